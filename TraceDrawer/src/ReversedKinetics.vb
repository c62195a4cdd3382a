Imports System.Configuration
Imports System.Text
Imports System.Xml

''' <summary>
''' Reversed Kinetics fit
''' </summary>
<Serializable()> _
Partial Public Class ReversedKinetics
    Inherits Overlay
    Implements IEvaluationTool

#Region "protected class members"

    ''' <summary>
    ''' Current version of the file format.
    ''' </summary>
    Private Const _FILE_VERSION As String = "2"

    ''' <summary>
    ''' XML node with information about reversed kinetics evaluation.
    ''' </summary>
    Private Const _XML_REVERSED_KINETICS As String = "ReversedKinetics"

    ''' <summary>
    ''' XML attribute with information which model to use.
    ''' </summary>
    Private Const _XML_FIT_MODEL As String = "Model"

    ''' <summary>
    ''' XML attribute to indicate if a fit have been made.
    ''' </summary>
    Private Const _XML_FIT_CALCULATED As String = "Calculated"

    ''' <summary>
    ''' XML attribute to indicate if errors should be shown or not.
    ''' </summary>
    Private Const _XML_SHOW_ERRORS As String = "ShowErrors"

    ''' <summary>
    ''' XML node with fitted curves
    ''' </summary>
    Private Const _XML_FITTED_CURVES As String = "FittedCurves"

    ''' <summary>
    ''' XML node with concentrations
    ''' </summary>
    Private Const _XML_CONCENTRATIONS As String = "Concentrations"

    ''' <summary>
    ''' XML node with information about the fit arguments
    ''' </summary>
    Private Const _XML_FIT_ARGUMENTS As String = "FitArguments"

    ''' <summary>
    ''' XML node with calculated values and name of curve.
    ''' </summary>
    Private Const _XML_CALCULATED_VALUES As String = "CalculatedValues"

    ''' <summary>
    ''' XML attribute to indicate which curve result corresponds to.
    ''' </summary>
    Private Const _XML_CALCULATED_CURVE_NAME As String = "CurveName"

    ''' <summary>
    ''' XML node for one fit argument
    ''' </summary>
    Private Const _XML_ARGUMENT As String = "Argument"

    ''' <summary>
    ''' XML attribute for argument name.
    ''' </summary>
    Private Const _XML_ARGUMENT_NAME As String = "Name"

    ''' <summary>
    ''' XML attribute for argument type.
    ''' </summary>
    Private Const _XML_ARGUMENT_TYPE As String = "Type"

    ''' <summary>
    ''' XML attribute for allow negative numbers.
    ''' </summary>
    Private Const _XML_ARGUMENT_ALLOW_NEGATIVE As String = "AllowNagative"

    ''' <summary>
    ''' XML attribute for scale.
    ''' </summary>
    Private Const _XML_ARGUMENT_SCALE As String = "Scale"

    ''' <summary>
    ''' XML attribute for value
    ''' </summary>
    Private Const _XML_ARGUMENT_VALUE As String = "Value"

    ''' <summary>
    ''' XML attribute for per set id.
    ''' </summary>
    Private Const _XML_ARGUMENT_PER_SET_ID As String = "PerSetId"

    ''' <summary>
    ''' Name of result table tag used when printing with STAMPA
    ''' </summary>
    Private Const _PRINT_TABLE_NAME As String = "result"

    ''' <summary>
    ''' Column name of the column containing the curve names.
    ''' </summary>
    Private Const _PRINT_COLUMN_CURVE_NAME As String = "curve"

    ''' <summary>
    ''' Column name of the column containing the results.
    ''' </summary>
    Private Const _PRINT_COLUMN_RESULT_NAME As String = "result"

    ''' <summary>
    ''' Column name of the column containing the errors.
    ''' </summary>
    Private Const _PRINT_COLUMN_ERROR_NAME As String = "error"

    ''' <summary>
    ''' String added after the name of the fitted curve
    ''' </summary>
    Friend Const FITTED_SUFFIX As String = " fitted"

    ''' <summary>
    ''' String to look for when deserializing
    ''' </summary>
    Friend Const CLASS_NAME As String = "ReversedKinetics"

    ''' <summary>
    ''' Text to add to undo item when finalize is selected "Finalized &lt;evaluation name&gt;".
    ''' </summary>
    Private Const _UNDO_FINALIZED_ITEM As String = "Finalized "

    ''' <summary>
    ''' Name of app config file section for reversed kinetics.
    ''' </summary>
    Private Const _CONFIG_SECTION As String = "reversedKineticsSection"

#End Region

#Region "protected&private class members"

    ''' <summary>
    ''' Pointer to the instance of the main GUI
    ''' </summary>
    <NonSerialized()> _
    Private _reversedKineticsMainGUI As IMainGUI

    ''' <summary>
    ''' The GUI of the reversed kinetics evaluation tool
    ''' </summary>
    <NonSerialized()> _
    Private _reversedKineticsForm As ReversedKineticsTabPageForm

    ''' <summary>
    ''' Which Reversed Kinetic model to use in the fit.
    ''' </summary>
    Private _reversedKineticModel As ReversedKineticFitModel

    ''' <summary>
    ''' The fit arguments for the fit.
    ''' </summary>
    Private _arguments As rmathif.FitArgument()

    ''' <summary>
    ''' Curve name (after cleanup) and the perset id number.
    ''' </summary>
    Private _perSetHash As Hashtable

    ''' <summary>
    ''' Curves calculated from the fit: curvename fitted.
    ''' </summary>
    Private _fittedReversedKineticCurves As ArrayList

    ''' <summary>
    ''' Results: fitted value of argument, curve data to which they belong.
    ''' </summary>
    Private _reversedKineticResults As Hashtable

    ''' <summary>
    ''' Flag to keep track if something have been calculated.
    ''' </summary>
    Private _hasResults As Boolean

    ''' <summary>
    ''' Indicate if the evaluation is finalized
    ''' </summary>
    Private _finalized As Boolean

    ''' <summary>
    ''' Name of curve and concentration changes for the curve.
    ''' </summary>
    Private _concentrationChanges As Hashtable

    ''' <summary>
    ''' True when in the fit step.
    ''' </summary>
    Private _inFitStep As Boolean

    ''' <summary>
    ''' True when concentrations are defined, false when performing fit.
    ''' </summary>
    Private _inConcStep As Boolean

    ''' <summary>
    ''' True if residuals should be drawn, false otherwise.
    ''' </summary>
    Private _showResiduals As Boolean

    ''' <summary>
    ''' Residuals, calculated when fit is done
    ''' </summary>
    Private _residualCurves As ArrayList

    ''' <summary>
    ''' True if errors and standard deviations should be shown.
    ''' </summary>
    <NonSerialized()> _
    Private _showErrors As Boolean

    ''' <summary>
    ''' Reference to the configuration file for default settings if present
    ''' </summary>
    <NonSerialized()> _
    Private _configuration As Hashtable

    ' variables for fitting
    ''' <summary>
    ''' The fit object
    ''' </summary>
    <NonSerialized()> _
    Private WithEvents _fitter As rmathif.RMath

    ''' <summary>
    ''' Event semaphore
    ''' </summary>
    <NonSerialized()> _
    Private _doingFit As Boolean

    ''' <summary>
    ''' Event semaphore
    ''' </summary>
    <NonSerialized()> _
    Private _fitResults As Boolean

    ' variables for progress counter
    ''' <summary>
    ''' Progress form that is used
    ''' </summary>
    <NonSerialized()> _
    Private WithEvents _progressForm As ProgressForm

#End Region

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        ' The constructor fills this table, and Initalize below replaces it with another empty
        ' one. Either way a new instance holds an empty table keyed by curve name, not Nothing.
        _concentrationChanges = New Hashtable()
        ' ConfigurationManager.GetSection returns Nothing when the application config file has no
        ' section with this name. In that case _configuration stays Nothing, and
        ' GetConfigParameters checks for that before it looks up per-model defaults. The field is
        ' NonSerialized, so an instance restored by binary deserialization keeps no configuration
        ' table, because that route does not run this constructor.
        _configuration = CType(ConfigurationManager.GetSection(_CONFIG_SECTION), Hashtable)
        ' Initalize sets every result and bookkeeping collection to a new, empty instance. Later
        ' code such as Curves, FindCurve and SaveToolXML then enumerates these collections without
        ' null checks until LoadXML or ClearFittedResults replaces them. _arguments is left as
        ' Nothing, which Update uses to detect that defaults still have to be installed.
        Initalize()
    End Sub

#Region "IExport"

    ''' <summary>
    ''' Determines if the curve can be removed by the user (dragging curve out of the view
    ''' or by selecting remove in the context menu).
    ''' </summary>
    Public ReadOnly Property AllowCurveRemove() As Boolean Implements IEvaluationTool.AllowCurveRemove
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' XML representation of the tool for print
    ''' </summary>
    Public ReadOnly Property PrintImageXML() As System.Xml.XmlElement Implements IEvaluationTool.PrintImageXML
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Image of the tool for print.
    ''' </summary>
    ''' <param name="imageName"></param>
    ''' <returns></returns>
    Public Function PrintImage(ByRef imageName As String) As System.Drawing.Bitmap Implements IEvaluationTool.PrintImage
        ' The ByRef image name and the returned bitmap are both Nothing. The printable output of
        ' this evaluation comes through the table properties PrintTablesRTF, PrintTablesStampaXML
        ' and PrintTablesValuesStampa.
        imageName = Nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' Name to show in GUI
    ''' </summary>
    Public ReadOnly Property ShowInGUI() As Boolean Implements IEvaluationTool.ShowInGUI
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Class properties"

    ''' <summary>
    ''' _finalized becomes True through SetAsFinalized, and LoadXML restores it from the Finalized
    ''' attribute. No shown code sets it back to False except LoadXML reading an older file without
    ''' that attribute.
    ''' </summary>
    Public ReadOnly Property Finalized() As Boolean Implements IEvaluationTool.Finalized
        Get
            Return _finalized
        End Get
    End Property

#End Region

#Region "IEvaluationTool"

    ''' <summary>
    ''' ToString representation for displayname and XML naming
    ''' </summary>
    Public ReadOnly Property EvaluationType() As String Implements IEvaluationTool.EvaluationType
        Get
            ' The enum member name returned here is also the text that SaveToolXML writes to the
            ' Model attribute and that LoadXML parses back with Enum.Parse. Renaming an enum
            ' member therefore changes both the displayed type and the saved model name.
            Return _reversedKineticModel.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Name if the class from IEvaluationTool.
    ''' </summary>
    Public ReadOnly Property ClassName() As String Implements IEvaluationTool.ClassName
        Get
            Return CLASS_NAME
        End Get
    End Property

    ''' <summary>
    ''' Name of company to get correct license file.
    ''' </summary>
    Public ReadOnly Property CompanyLicenseCode() As String Implements IEvaluationTool.CompanyLicenseCode
        Get
            Return "LTV"
        End Get
    End Property

    ''' <summary>
    ''' The disable general tabs.
    ''' </summary>
    Public ReadOnly Property DisableGeneralTabs() As Integer() Implements IEvaluationTool.DisableGeneralTabs
        Get
            ' A new array is built on every read. It holds the numeric ids of the Help,
            ' ExtractCurve and Options run tabs, cast from the ParseTraceDrawer.RunTabID enum to
            ' Integer for the host.
            Return New Integer() {CInt(ParseTraceDrawer.RunTabID.Help), CInt(ParseTraceDrawer.RunTabID.ExtractCurve), CInt(ParseTraceDrawer.RunTabID.Options)}
        End Get
    End Property

    ''' <summary>
    ''' True if results have been calculated, false otherwise
    ''' </summary>
    Public ReadOnly Property HasResults() As Boolean Implements IEvaluationTool.HasResults
        Get
            ' FitCurves sets the flag after the first curve whose fit finished. LoadXML restores
            ' it from the Calculated attribute, and ClearFittedResults and Initalize reset it.
            ' Curves, Curves(onlyBase), SaveToolXML and CreateSummaryDataTable all use it to
            ' decide whether fitted data exists.
            Return _hasResults
        End Get
    End Property

    ''' <summary>
    ''' Initiates the parameters for this object during creation.
    ''' </summary>
    ''' <param name="id">Id value to indicate the name of the object.</param>
    ''' <param name="displayName">Name to display for the object.</param>
    Public Sub Initiate(ByVal id As String, ByVal displayName As String) Implements IEvaluationTool.Initiate
        ' The id is kept as the base overlay's file name. The display name later becomes part of
        ' the undo text in SetAsFinalized and the first cell of the summary row built by
        ' CreateSummaryDataTable.
        _fileName = id
        _displayName = displayName
    End Sub

    ''' <summary>
    ''' Name of the evaluation tool used in the GUI.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IEvaluationTool.Name
        Get
            Return "Concentration determination"
        End Get
    End Property

    ''' <summary>
    ''' Result tables for print.
    ''' </summary>
    Public ReadOnly Property PrintTablesRTF() As String Implements IEvaluationTool.PrintTablesRTF
        Get
            ' Every read rebuilds the result DataTable from the current fit results and the
            ' current ShowErrors setting, then converts it with PrintTools.BuildTableRTF. The text
            ' therefore always matches the latest fit; nothing is cached.
            Return GetRTFResultTables()
        End Get
    End Property

    ''' <summary>
    ''' Result tables for print.
    ''' </summary>
    Public ReadOnly Property PrintTablesStampaXML() As ArrayList Implements IEvaluationTool.PrintTablesStampaXML
        Get
            ' Every read rebuilds the result table and splits its result columns into several
            ' print tables. The split happens where the summed column widths would exceed the
            ' width limit used in GetStampaResultTables.
            Return GetStampaResultTables()
        End Get
    End Property

    ''' <summary>
    ''' All values that are shown in the tables
    ''' </summary>
    Public ReadOnly Property PrintTablesValuesStampa() As System.Collections.ArrayList Implements IEvaluationTool.PrintTablesValuesStampa
        Get
            ' The list holds one DataTable with all rows and columns. The tables from
            ' PrintTablesStampaXML split those same columns into width-limited groups.
            Return GetStampaResultValues()
        End Get
    End Property

    ''' <summary>
    ''' String with the id of the evaluation.
    ''' </summary>
    Public ReadOnly Property RunID() As String Implements IEvaluationTool.RunID
        Get
            ' ID comes from the base overlay. The run id of this evaluation is the overlay's own
            ' id.
            Return ID
        End Get
    End Property

    ''' <summary>
    ''' Serialize a reversed kinetics evaluation into XML from it's last state.
    ''' </summary>
    ''' <param name="parentNode">Node where evaluation should be added.</param>
    ''' <param name="progressForm">Form that will show progress</param>
    Public Sub SaveToolXML(ByVal parentNode As System.Xml.XmlNode, ByVal progressForm As ProgressForm) Implements IEvaluationTool.SaveToolXML
        Try

            ' Before anything is written, the tab page form is asked to push its current model
            ' input back into this object, so values typed on the page are part of the saved
            ' state. The step flags decide whether this happens, and it is skipped when no form
            ' has been created yet through TabPage.
            If Not _inConcStep OrElse Not _inFitStep Then
                If _reversedKineticsForm IsNot Nothing Then
                    _reversedKineticsForm.GetModelInput(False)
                End If
            End If

            ' general as for other Evaluations
            Dim evaluation As XmlElement = parentNode.OwnerDocument.CreateElement("Evaluation")
            parentNode.AppendChild(evaluation)
            evaluation.SetAttribute("ClassName", ClassName)
            evaluation.SetAttribute("Assembly", System.Reflection.Assembly.GetAssembly(GetType(Kinetics)).FullName)
            evaluation.SetAttribute("Version", _FILE_VERSION)

            ' unique for reversed kinetics
            Dim reversedKineticsElement As XmlElement = parentNode.OwnerDocument.CreateElement(_XML_REVERSED_KINETICS)
            evaluation.AppendChild(reversedKineticsElement)
            ' Model, Calculated, Finalized and ShowErrors are written as enum and Boolean text.
            ' LoadXML reads them back with Enum.Parse and Boolean.Parse. Model and Calculated are
            ' required on load, while Finalized and ShowErrors are optional and default to False.
            reversedKineticsElement.SetAttribute(_XML_FIT_MODEL, _reversedKineticModel.ToString())
            reversedKineticsElement.SetAttribute(_XML_FIT_CALCULATED, _hasResults.ToString())
            reversedKineticsElement.SetAttribute("Finalized", _finalized.ToString())
            reversedKineticsElement.SetAttribute(_XML_SHOW_ERRORS, _showErrors.ToString())

            ' Fit argument information
            Dim args As XmlElement = parentNode.OwnerDocument.CreateElement(_XML_FIT_ARGUMENTS)
            reversedKineticsElement.AppendChild(args)

            Dim argument As XmlElement
            Dim svalues As StringBuilder
            Dim i As Integer
            ' Each fit argument becomes one Argument element. Its attributes hold the name, scope
            ' type, negative flag and scale, and its text holds all start values separated by
            ' tabs. Numbers use the invariant culture, so a file written under a locale with
            ' decimal commas still parses elsewhere.
            If _arguments IsNot Nothing Then
                For Each fa As rmathif.FitArgument In _arguments
                    argument = parentNode.OwnerDocument.CreateElement(_XML_ARGUMENT)
                    args.AppendChild(argument)
                    argument.SetAttribute(_XML_ARGUMENT_NAME, fa.name)
                    argument.SetAttribute(_XML_ARGUMENT_TYPE, fa.argumentType.ToString())
                    argument.SetAttribute(_XML_ARGUMENT_ALLOW_NEGATIVE, fa.allowNegative.ToString())
                    argument.SetAttribute(_XML_ARGUMENT_SCALE, fa.scale.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
                    svalues = New StringBuilder()
                    For i = 0 To fa.fitVariable.Length - 1
                        svalues.Append(fa.fitVariable(i).ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
                        svalues.Append(ControlChars.Tab)
                    Next
                    ' The loop leaves a tab after every value, and Trim removes the last one. For
                    ' start values {1, 2} the text is "1", tab, "2". LoadXML splits on tabs to get the
                    ' same two values back.
                    argument.InnerText = svalues.ToString().Trim()
                Next
            End If

            ' perset id
            Dim perSet As XmlElement = parentNode.OwnerDocument.CreateElement(_XML_ARGUMENT_PER_SET_ID)
            args.AppendChild(perSet)
            svalues = New StringBuilder()
            Dim de As DictionaryEntry
            For Each kvp As DictionaryEntry In _perSetHash
                de = kvp
                svalues.Append(de.Key.ToString())
                svalues.Append(ControlChars.Tab)
                svalues.Append(de.Value.ToString())
                svalues.Append(ControlChars.Lf)
            Next
            perSet.InnerText = svalues.ToString().Trim()

            Dim areaDE As DictionaryEntry
            Dim curveName As String
            Dim areaArray As ArrayList
            Dim changeNode As XmlElement
            Dim cc As ConcentrationChange

            ' One Concentrations element is written per curve, with the curve name in the
            ' EXPORT_CURVE attribute and one line per change: time point, tab, concentration. The
            ' time points are the stored values, already multiplied by the x-unit scale in
            ' ConcentrationChangeAdd, so a version 2 load takes them unchanged.
            For Each dataentry As DictionaryEntry In _concentrationChanges
                areaDE = dataentry
                curveName = CStr(areaDE.Key)
                areaArray = CType(areaDE.Value, ArrayList)
                changeNode = parentNode.OwnerDocument.CreateElement(_XML_CONCENTRATIONS)
                reversedKineticsElement.AppendChild(changeNode)
                changeNode.SetAttribute(EXPORT_CURVE, curveName)
                svalues = New StringBuilder()
                For Each o As Object In areaArray
                    cc = CType(o, ConcentrationChange)
                    svalues.Append(cc.TimePoint.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
                    svalues.Append(ControlChars.Tab)
                    svalues.Append(cc.Concentration.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
                    svalues.Append(ControlChars.Lf)
                Next

                changeNode.InnerText = svalues.ToString().Trim()

            Next

            Dim res As Result

            ' Fitted curves and calculated values are written only when a fit produced results.
            ' LoadXML reads these elements only when the Calculated attribute is True, so writer
            ' and reader stay in step.
            If _hasResults Then
                ' fitted curves info
                Dim fitted As XmlElement = parentNode.OwnerDocument.CreateElement(_XML_FITTED_CURVES)
                reversedKineticsElement.AppendChild(fitted)

                Dim c As Curve
                For Each curve As Curve In _fittedReversedKineticCurves
                    c = curve
                    c.SaveXML(fitted)
                Next

                Dim kvp As DictionaryEntry
                ' fit results
                Dim argResults As XmlElement
                ' Each curve's results go into one CalculatedValues element keyed by the fitted
                ' curve name. Its text is the save strings of the curve's Result objects joined in
                ' list order. LoadXML splits that text on line feeds and builds one Result per
                ' piece, so the order of results, and with it the column order of every table,
                ' survives a round trip.
                For Each dataentry As DictionaryEntry In _reversedKineticResults
                    kvp = dataentry
                    argResults = parentNode.OwnerDocument.CreateElement(_XML_CALCULATED_VALUES)
                    reversedKineticsElement.AppendChild(argResults)
                    argResults.SetAttribute(_XML_CALCULATED_CURVE_NAME, kvp.Key.ToString())
                    svalues = New StringBuilder()
                    For Each o As Result In CType(kvp.Value, ArrayList)
                        res = o
                        svalues.Append(res.GetSaveString())
                    Next
                    argResults.InnerText = svalues.ToString().Trim()
                Next
            End If

            ' The base overlay data is written last, in its own element, through the inherited
            ' SaveXML. _isDirty is cleared only after every part has been written, so an exception
            ' anywhere above leaves the evaluation marked as changed.
            Dim overlayElement As XmlElement = parentNode.OwnerDocument.CreateElement("BaseOverlay")
            evaluation.AppendChild(overlayElement)
            SaveXML(overlayElement, progressForm)
            _isDirty = False
        Catch e As System.Exception
            ' The bare Throw rethrows the original exception with its stack trace, so the caller
            ' of SaveToolXML sees the failure exactly as it happened.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Deserialize a reversed Kinetics evaluation from XML.
    ''' </summary>
    ''' <param name="evaluationNode">Node with evaluation</param>
    ''' <param name="progressForm">Form to reports progress to user</param>
    Public Sub LoadXML(ByVal evaluationNode As System.Xml.XmlElement, ByVal progressForm As ProgressForm) Implements IEvaluationTool.LoadXML
        Try
            ' The version is read before anything else, because the concentration parsing below
            ' multiplies time points from version "1" files by the current x-unit scale.
            Dim fileVersion As String = evaluationNode.GetAttribute("Version")

            Dim reveresdKinetics As XmlNode = evaluationNode.SelectSingleNode(_XML_REVERSED_KINETICS)
            ' Model and Calculated are required. A missing attribute gives a
            ' NullReferenceException on .Value, and an unknown model name makes Enum.Parse throw
            ' an ArgumentException. The catch below passes either to the caller.
            _reversedKineticModel = CType([Enum].Parse(GetType(ReversedKineticFitModel), reveresdKinetics.Attributes(_XML_FIT_MODEL).Value), ReversedKineticFitModel)
            _hasResults = Boolean.Parse(reveresdKinetics.Attributes(_XML_FIT_CALCULATED).Value)
            ' Files written without a Finalized or ShowErrors attribute load as not finalized and
            ' with errors hidden.
            If reveresdKinetics.Attributes("Finalized") IsNot Nothing Then
                _finalized = Boolean.Parse(reveresdKinetics.Attributes("Finalized").Value)
            Else
                _finalized = False
            End If
            If reveresdKinetics.Attributes(_XML_SHOW_ERRORS) IsNot Nothing Then
                _showErrors = Boolean.Parse(reveresdKinetics.Attributes(_XML_SHOW_ERRORS).Value)
            Else
                _showErrors = False
            End If

            ' get the fit arguments
            Dim argumentsNode As XmlNode = reveresdKinetics.SelectSingleNode(_XML_FIT_ARGUMENTS)
            ' The array is sized from the number of Argument elements, and the loop fills it in
            ' document order. Each argument keeps the position it had when saved, which matters
            ' because per-curve values are picked by index during the fit.
            _arguments = New rmathif.FitArgument(argumentsNode.SelectNodes(_XML_ARGUMENT).Count - 1) {}
            Dim argNodeList As XmlNodeList = argumentsNode.SelectNodes(_XML_ARGUMENT)
            Dim argument As XmlNode
            Dim fitVars As String()
            Dim fa As rmathif.FitArgument
            For i As Integer = 0 To argNodeList.Count - 1
                argument = argNodeList(i)
                fa = New rmathif.FitArgument()
                fa.name = argument.Attributes(_XML_ARGUMENT_NAME).Value
                fa.argumentType = CType([Enum].Parse(GetType(rmathif.FitArgument.FitArgumentType), argument.Attributes(_XML_ARGUMENT_TYPE).Value), rmathif.FitArgument.FitArgumentType)
                fa.allowNegative = Boolean.Parse(argument.Attributes(_XML_ARGUMENT_ALLOW_NEGATIVE).Value)
                fa.scale = Double.Parse(argument.Attributes(_XML_ARGUMENT_SCALE).Value, System.Globalization.NumberStyles.Float, System.Globalization.NumberFormatInfo.InvariantInfo)
                ' The start values are split on tabs and parsed with the invariant culture,
                ' matching SaveToolXML. An Argument element with empty text yields a single empty
                ' field, which Double.Parse rejects with a FormatException.
                fitVars = argument.InnerText.Split(New Char() {ControlChars.Tab})
                fa.fitVariable = New Double(fitVars.Length - 1) {}
                For j As Integer = 0 To fitVars.Length - 1
                    fa.fitVariable(j) = Double.Parse(fitVars(j), System.Globalization.NumberStyles.Float, System.Globalization.NumberFormatInfo.InvariantInfo)
                Next
                _arguments(i) = fa
            Next

            _perSetHash = New Hashtable()
            Dim perSet As XmlNode = argumentsNode.SelectSingleNode(_XML_ARGUMENT_PER_SET_ID)
            ' The per-set text is split on line feeds, and any line that does not split into
            ' exactly two tab-separated fields is skipped, including the single empty line of an
            ' empty element. CInt turns the id text into the integer stored against the curve
            ' name.
            Dim idlines As String() = perSet.InnerText.Split(New Char() {ControlChars.Lf})
            For Each idline As String In idlines
                fitVars = idline.Split(New Char() {ControlChars.Tab})
                If fitVars.Length = 2 Then ' should be only the name and the value
                    _perSetHash.Add(fitVars(0), CInt(fitVars(1)))
                End If
            Next

            _concentrationChanges = New Hashtable()
            Dim cc As ConcentrationChange

            Dim concElementList As XmlElement
            Dim ccArray As ArrayList
            Dim value As String
            Dim concentrationsList As XmlNodeList = reveresdKinetics.SelectNodes(_XML_CONCENTRATIONS)
            ' Each Concentrations element becomes one ArrayList of ConcentrationChange objects. As
            ' with the per-set ids, only lines with exactly two tab-separated numbers are kept.
            For Each cList As XmlElement In concentrationsList
                concElementList = cList
                ccArray = New ArrayList()
                value = concElementList.InnerText
                Dim values As String() = value.Split(New Char() {ControlChars.Lf})
                For Each v As String In values
                    fitVars = v.Split(New Char() {ControlChars.Tab})
                    If fitVars.Length = 2 Then ' should be only the name and the value
                        cc = New ConcentrationChange(Double.Parse(fitVars(0), System.Globalization.NumberStyles.Float, System.Globalization.NumberFormatInfo.InvariantInfo), _
                                                     Double.Parse(fitVars(1), System.Globalization.NumberStyles.Float, System.Globalization.NumberFormatInfo.InvariantInfo))
                        ' NOTE! In version 1 concentration changes where relative to seconds.
                        ' In version 2 this changed to whatever user set it to.
                        ' The conversion points XAxisUnit is set, so this is OK.
                        If fileVersion = "1" Then
                            cc.TimePoint = cc.TimePoint * Run.GetXUnitScaleValue(XAxisUnit)
                        End If
                        ccArray.Add(cc)
                    End If
                Next
                ' Sorting restores time order after loading. ConcentrationChangeRemove and
                ' ConcentrationChangeUpdate use BinarySearch, and CreateFitCurves walks the
                ' changes one after another, so all three depend on that order. Hashtable.Add
                ' throws if two elements name the same curve.
                ccArray.Sort()
                _concentrationChanges.Add(concElementList.Attributes(EXPORT_CURVE).Value, ccArray)
            Next


            If _hasResults Then
                _fittedReversedKineticCurves = New ArrayList()
                Dim element As XmlElement
                Dim curve As Curve
                ' Each curve under FittedCurves is rebuilt through the Curve constructor that
                ' takes an XmlElement. They keep their saved names, which end in FITTED_SUFFIX, so
                ' FindCurve and CalculateResiduals can match them to the base curves again.
                Dim curveNodes As XmlNodeList = reveresdKinetics.SelectSingleNode(_XML_FITTED_CURVES).SelectNodes(EXPORT_CURVE)
                For Each curveXML As XmlElement In curveNodes
                    element = curveXML
                    curve = New Curve(element)
                    _fittedReversedKineticCurves.Add(curve)
                Next

                _reversedKineticResults = New Hashtable()
                Dim results As ArrayList
                Dim resultsElementList As XmlElement
                Dim resultsList As XmlNodeList = reveresdKinetics.SelectNodes(_XML_CALCULATED_VALUES)
                For Each rList As XmlElement In resultsList
                    resultsElementList = rList
                    results = New ArrayList()
                    value = resultsElementList.InnerText
                    ' Each line-feed-separated piece of the results text becomes one Result
                    ' through its string constructor. This mirrors the concatenated save strings
                    ' written by SaveToolXML.
                    Dim stringValues As String() = value.Split(New Char() {ControlChars.Lf})
                    For Each sv As String In stringValues
                        results.Add(New Result(sv))
                    Next

                    _reversedKineticResults.Add(resultsElementList.Attributes(_XML_CALCULATED_CURVE_NAME).Value, results)
                Next
            End If


            ' GetElementsByTagName searches all descendants of the evaluation node, and the first
            ' element named Overlay is handed to the base parser. _isDirty is cleared afterwards,
            ' so a freshly loaded evaluation counts as unchanged.
            Dim overlayNode As XmlElement = CType(evaluationNode.GetElementsByTagName("Overlay").Item(0), XmlElement)

            ParseOverlayXMLNode(overlayNode, progressForm)
            _isDirty = False
        Catch e As System.Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Values to put in summary table
    ''' </summary>
    Public ReadOnly Property SummaryResults() As DataTable Implements IEvaluationTool.SummaryResults
        Get
            ' The table is rebuilt from the current results on every read. With no results it has
            ' no columns and no rows.
            Return CreateSummaryDataTable()
        End Get
    End Property

    ''' <summary>
    ''' The GUI of the tool
    ''' </summary>
    ''' <param name="mainGUI">Pointer to the MainGUI class</param>
    ''' <param name="tabPageSize">Size of the Tab page of the Evaluate tab.</param>
    ''' <returns>TabPage to included in the GUI</returns>
    Public ReadOnly Property TabPage(ByVal mainGUI As IMainGUI, ByVal tabPageSize As System.Drawing.Size) As TabPage Implements IEvaluationTool.TabPage
        Get
            ' The main GUI reference is replaced on every read. FitCurves and SetAsFinalized call
            ' methods on it, so they need TabPage to have been read at least once. The form is
            ' created only the first time; later reads reuse it even when a different tabPageSize
            ' is passed.
            _reversedKineticsMainGUI = mainGUI
            If _reversedKineticsForm Is Nothing Then
                _reversedKineticsForm = New ReversedKineticsTabPageForm(Me, tabPageSize)
            End If
            Return _reversedKineticsForm._kineticsTabPage
        End Get
    End Property

    ''' <summary>
    ''' Description of the tools function. Is e.g. shown when creating a new tool.
    ''' </summary>
    Public ReadOnly Property ToolDescription() As String Implements IEvaluationTool.ToolDescription
        Get
            Return "Evaluate the kinetics of the interaction."
        End Get
    End Property

    ''' <summary>
    ''' Update the GUI with new information
    ''' </summary>
    Public Sub Update() Implements IEvaluationTool.Update
        ' set the default concentration change
        Dim firstCurveWithDefaultConc As Boolean = False
        ' The first Update that sees curves while _arguments is still Nothing installs the
        ' one-to-one model with its default arguments. The local flag also marks every curve as
        ' selected in the graph, but only on that first pass.
        If _arguments Is Nothing AndAlso _curves.Count > 0 Then
            _reversedKineticModel = ReversedKineticFitModel.ReversedKineticsOneToOne
            _arguments = FitArgumentsOneToOne()
            firstCurveWithDefaultConc = True
        End If

        ' Every curve without an entry gets a first change at its XMin with concentration 0.
        ' ConcentrationChangeAdd scales that time to its stored unit. Curves that already have
        ' changes keep them, so calling Update again adds nothing for known curves.
        For Each c As Curve In _curves
            If Not _concentrationChanges.ContainsKey(c.Name) Then
                ConcentrationChangeAdd(c, c.XMin, 0)
            End If
            If firstCurveWithDefaultConc Then
                c.ZedGraphSelected = True
            End If
        Next

        ' The tab page is refreshed only when it exists. The saved parameter sets, the
        ' concentration table and the result view are redrawn from the state that was just
        ' updated.
        If _reversedKineticsForm IsNot Nothing Then
            _reversedKineticsForm.UpdateSavedParameterSets()
            _reversedKineticsForm.UpdateConcentrationTable()
            _reversedKineticsForm.UpdateResults()
        End If
    End Sub

#End Region

#Region "Overlay Methods"

    ''' <summary>
    ''' Create a deep copy of the Reversed Kinetics object including all references objects
    ''' </summary>
    ''' <returns>A deep copy of the Reversed Kinetics object</returns>
    Public Overrides Function Clone() As Object
        ' After the base clone, the fit arguments are replaced by copies with cloned fitVariable
        ' arrays. Editing start values on the copy then leaves this instance's arrays untouched.
        Dim copy As ReversedKinetics = CType(MyBase.Clone(), ReversedKinetics)
        copy.FitArguments = CopyFitArguments(FitArguments)
        Return copy
    End Function

    ''' <summary>
    ''' Stops any observer and release the object
    ''' </summary>
    Public Overrides Sub Dispose()
        ' The form is disposed and its reference cleared, so a later read of TabPage would create
        ' a new one. The fitter reference is dropped before the base overlay disposes its own
        ' state.
        If _reversedKineticsForm IsNot Nothing Then
            _reversedKineticsForm.Dispose()
            _reversedKineticsForm = Nothing
        End If

        If _fitter IsNot Nothing Then
            _fitter = Nothing
        End If

        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Return the type of object.
    ''' </summary>
    Public Overrides ReadOnly Property DataType() As String
        Get
            Return "IEvaluationTool"
        End Get
    End Property

    ''' <summary>
    ''' Find a Curve with the specified name
    ''' </summary>
    ''' <param name="name">Name of the curve to look for</param>
    ''' <param name="myCurve">Reference to the curve if found</param>
    ''' <returns>True if curve was found, false otherwise</returns>
    Public Overrides Function FindCurve(ByVal name As String, ByRef myCurve As Curve) As Boolean
        ' Fitted curves are searched first, then residual curves, then the base curves through the
        ' overlay's own FindCurve. Names are compared with String.Equals, which is exact and
        ' case-sensitive, so "A fitted" and "a fitted" are different curves.
        If _fittedReversedKineticCurves IsNot Nothing OrElse _fittedReversedKineticCurves.Count > 0 Then
            For Each curve As Curve In _fittedReversedKineticCurves
                myCurve = curve
                If myCurve.Name.Equals(name) Then
                    Return True
                End If
            Next
        End If
        If _residualCurves IsNot Nothing OrElse _residualCurves.Count > 0 Then
            For Each curve As Curve In _residualCurves
                myCurve = curve
                If myCurve.Name.Equals(name) Then
                    Return True
                End If
            Next
        End If
        Return MyBase.FindCurve(name, myCurve)
    End Function

    ''' <summary>
    ''' Find a Curve with the specified name
    ''' </summary>
    ''' <param name="name">Name of the curve to look for</param>
    ''' <returns>A reference to the curve if found, otherwise null</returns>
    Public Overrides Function GetCurve(ByVal name As String) As Curve
        ' FindCurve already includes the base search. When it fails, the base GetCurve decides
        ' what is returned for an unknown name.
        Dim curve As Curve = Nothing
        If FindCurve(name, curve) Then
            Return curve
        End If
        Return MyBase.GetCurve(name)
    End Function

    ''' <summary>
    ''' Find all curves that are not raw data.
    ''' </summary>
    Public Overrides ReadOnly Property Curves() As System.Collections.ArrayList
        Get
            ' The two views exclude each other. With residuals switched on, the list holds only
            ' residual curves. Otherwise it holds the fitted curves, when results exist, placed
            ' ahead of the base curves.
            Dim overlayCurves As New ArrayList()

            ' If residuals, add those only
            If _showResiduals Then
                overlayCurves.AddRange(_residualCurves)
            Else
                ' View only the active curves
                If _hasResults Then
                    overlayCurves.AddRange(_fittedReversedKineticCurves)
                End If
                overlayCurves.AddRange(_curves)
            End If
            Return overlayCurves
        End Get
    End Property

    ''' <summary>
    ''' Unlike the parameterless Curves, this overload keeps the base curves in every case. When
    ''' results exist and onlyBase is False, it also adds residuals and fitted curves. Passing True
    ''' returns just the base curves, which CalculateResiduals, GetNumericalValue and
    ''' GetCurveSetData rely on.
    ''' </summary>
    Public Overloads ReadOnly Property Curves(ByVal onlyBase As Boolean) As ArrayList
        Get
            Dim overlayCurves As New ArrayList()

            If Not onlyBase Then
                If _hasResults Then
                    If _showResiduals Then
                        overlayCurves.AddRange(_residualCurves)
                    End If
                    overlayCurves.AddRange(_fittedReversedKineticCurves)
                End If
            End If
            overlayCurves.AddRange(_curves)
            Return overlayCurves
        End Get
    End Property

    ''' <summary>
    ''' True if residuals should be drawn, false otherwise.
    ''' </summary>
    Friend Property ShowResiduals() As Boolean
        Get
            Return _showResiduals
        End Get
        Set(ByVal value As Boolean)
            ' Residuals are computed on first use, when the list is still empty. After that,
            ' toggling the flag reuses the stored list. ClearFittedResults empties the list, and
            ' FitCurves adds new residuals once all curves are fitted.
            _showResiduals = value
            ' calculate residuals if this is the first time
            If _residualCurves Is Nothing OrElse _residualCurves.Count = 0 Then
                CalculateResiduals()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The visible curves come back in the same order as Curves(onlyBase), which is the order of
    ''' the base curve list. GetStartValueArray numbers start values in this order, and
    ''' CreateFitCurves walks the same list, so value index i and the i-th fitted curve refer to the
    ''' same curve.
    ''' </summary>
    Friend ReadOnly Property VisibleCurves(ByVal onlyBase As Boolean) As ArrayList
        Get
            Dim visibles As New ArrayList()
            For Each c As Curve In Curves(onlyBase)
                If c.Visible Then
                    visibles.Add(c)
                End If
            Next
            Return visibles
        End Get
    End Property

    Friend Property ShowErrors() As Boolean
        Get
            Return _showErrors
        End Get
        Set(ByVal value As Boolean)
            _showErrors = value
        End Set
    End Property

    ''' <summary>
    ''' True when in the fit step.
    ''' </summary>
    Friend Property InFitStep() As Boolean
        Get
            Return _inFitStep
        End Get
        Set(ByVal value As Boolean)
            _inFitStep = value
        End Set
    End Property

    ''' <summary>
    ''' True when defining concentrations, false when performing fit.
    ''' </summary>
    Friend Property InConcStep() As Boolean
        Get
            Return _inConcStep
        End Get
        Set(ByVal value As Boolean)
            _inConcStep = value
        End Set
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' The live table is returned, not a copy. Callers that add to it change what the fit and
    ''' SaveToolXML use, and ClearPerSetIds replaces it with a new table rather than emptying this
    ''' one.
    ''' </summary>
    Public ReadOnly Property PerSetIds() As Hashtable
        Get
            Return _perSetHash
        End Get
    End Property

    ''' <summary>
    ''' Get/Set the arguments in the fit.
    ''' </summary>
    Public Property FitArguments() As rmathif.FitArgument()
        Get
            Return _arguments
        End Get
        Set(ByVal value As rmathif.FitArgument())
            ' The array is stored as given, without copying, so later changes the caller makes to
            ' its elements show up in the fit. Assigning marks the evaluation as changed.
            _arguments = value
            _isDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Get the calculated values of the fit.
    ''' </summary>
    Public ReadOnly Property FitResults() As Hashtable
        Get
            Return _reversedKineticResults
        End Get
    End Property

    ''' <summary>
    ''' Get the change in concentration for each curve.
    ''' </summary>
    Public ReadOnly Property ConcentrationChanges() As Hashtable
        Get
            Return _concentrationChanges
        End Get
    End Property

    ''' <summary>
    ''' Which Fit model to use.
    ''' </summary>
    Friend Property FitModel() As ReversedKineticFitModel
        Get
            Return _reversedKineticModel
        End Get
        Set(ByVal value As ReversedKineticFitModel)
            ' New default arguments for the chosen model are created only while _arguments is
            ' Nothing. Switching models after arguments exist keeps the old argument array
            ' unchanged. GetDefaultFitValues supplies fresh defaults for a given model.
            _reversedKineticModel = value
            If _arguments Is Nothing Then
                Select Case _reversedKineticModel
                    Case ReversedKineticFitModel.ReversedKineticsOneToOne
                        _arguments = FitArgumentsOneToOne()
                    Case ReversedKineticFitModel.ReversedKineticsOneToOneFlexT
                        _arguments = FitArgumentsOneToOneFlexT()
                    Case ReversedKineticFitModel.ReversedKineticsOneToTwo
                        _arguments = FitArgumentsOneToTwo()
                    Case ReversedKineticFitModel.ReversedKineticsOneToTwoFlexT
                        _arguments = FitArgumentsOneToTwoFlexT()
                End Select
            End If
        End Set
    End Property

    ''' <summary>
    ''' The MainGUI object
    ''' </summary>
    Friend ReadOnly Property IMainGUI() As IMainGUI
        Get
            Return _reversedKineticsMainGUI
        End Get
    End Property

#End Region

#Region "public methods"

    ''' <summary>
    ''' Copy concentrations changes
    ''' </summary>
    ''' <param name="changes">Hash table (curve name, concentration changes)</param>
    Friend Sub SetConcentrationChanges(ByVal changes As Hashtable)
        ' The caller's table becomes the stored one by reference, and the dirty flag is not
        ' touched here.
        _concentrationChanges = changes
        Return
    End Sub

    ''' <summary>
    ''' Remove concentration changes for curves that does not exist.
    ''' </summary>
    Friend Sub UpdateConcentrationChanges()
        ' Names to drop are gathered first and removed in a second loop, because changing a
        ' Hashtable while enumerating its Keys throws InvalidOperationException. GetCurve also
        ' finds fitted and residual curves, so a change list survives for any name found in any of
        ' the three lists.
        Dim removedCurves As New ArrayList()
        Dim curveName As String
        For Each o As Object In _concentrationChanges.Keys
            curveName = CStr(o)
            If GetCurve(curveName) Is Nothing Then
                removedCurves.Add(curveName)
            End If
        Next
        For Each o As Object In removedCurves
            curveName = CStr(o)
            _concentrationChanges.Remove(curveName)
        Next
    End Sub

    ''' <summary>
    ''' The curves that CreateFitCurves builds for fitting, one per visible curve, are copied into a
    ''' typed array in the same order.
    ''' </summary>
    Friend Function GetXYCCurves() As rmathif.CurveXYC()
        Dim i As Integer = 0
        Dim c As rmathif.CurveXYC
        Dim fitCurves As ArrayList = CreateFitCurves()
        Dim fitCurvesArray As rmathif.CurveXYC() = New rmathif.CurveXYC(fitCurves.Count - 1) {}
        For Each o As Object In fitCurves
            c = CType(o, rmathif.CurveXYC)
            fitCurvesArray(i) = c
            i += 1
        Next
        Return fitCurvesArray
    End Function

    ''' <summary>
    ''' Determines if the number is formated with scientific notation in GUI and output.
    ''' </summary>
    ''' <param name="argumentName">Name of argument</param>
    ''' <returns>True if scientific notation, false otherwise.</returns>
    Friend Shared Function UseScientificNotation(ByVal argumentName As String) As Boolean
        ' The test is a case-sensitive prefix match, so every name beginning with "ka", "kd" or
        ' "conc" is formatted in scientific notation. The longer prefixes are already covered by
        ' the shorter ones. "KD1" from CalculateKDResult does not match and gets the plain number
        ' format.
        If argumentName.StartsWith("ka") OrElse argumentName.StartsWith("kd") OrElse argumentName.StartsWith("ka1") OrElse argumentName.StartsWith("ka2") OrElse argumentName.StartsWith("kd1") OrElse argumentName.StartsWith("kd2") OrElse argumentName.StartsWith("conc") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Set evaluation as finalized
    ''' </summary>
    Friend Sub SetAsFinalized()
        ' The undo entry is recorded before the flag changes, and the overview and miniature are
        ' refreshed after it, so both show the finalized state. _reversedKineticsMainGUI is set
        ' only by the TabPage getter, so that getter has to have been read first.
        _reversedKineticsMainGUI.AddUndo(_UNDO_FINALIZED_ITEM & _displayName)
        _finalized = True
        _reversedKineticsMainGUI.PopulateOverviewGUI()
        _reversedKineticsMainGUI.UpdateMiniature()
    End Sub

    ''' <summary>
    ''' Create a copy of the current fit arguments include all class members.
    ''' </summary>
    ''' <param name="originalFitArguments">Array with FitArguments to copy.</param>
    ''' <returns>A copy of the fit arguments</returns>
    Friend Function CopyFitArguments(ByVal originalFitArguments As rmathif.FitArgument()) As rmathif.FitArgument()
        ' Each argument is rebuilt through the FitArgument constructor with a cloned fitVariable
        ' array. Changing values in the copy then does not reach the original arrays.
        Dim copy As rmathif.FitArgument() = New rmathif.FitArgument(originalFitArguments.Length - 1) {}
        Dim argument As rmathif.FitArgument
        Dim originalFitArgument As rmathif.FitArgument
        For i As Integer = 0 To originalFitArguments.Length - 1
            originalFitArgument = originalFitArguments(i)
            argument = New rmathif.FitArgument(originalFitArgument.name, originalFitArgument.argumentType, CType(originalFitArgument.fitVariable.Clone(), Double()), originalFitArgument.allowNegative)
            copy(i) = argument
        Next
        Return copy
    End Function

    ''' <summary>
    ''' Create a copy of the current fit arguments with a single fit value instead of a an array (used for Reversed kinetics, when
    ''' all curves in a dataset can share same parameter or it can be unique for all curve).
    ''' <param name="originalFitArguments">Array with FitArguments to copy.</param>
    ''' <param name="index">Index in array with fit values.</param>
    ''' <returns>A copy of the fit arguments</returns>
    ''' For arrays with length of 1 the index is set to zero.
    ''' For array with length > 1, value at index is copied.
    ''' </summary>
    Friend Function CopyFitArguments(ByVal originalFitArguments As rmathif.FitArgument(), ByVal index As Integer) As rmathif.FitArgument()
        ' Each copy holds a single value taken from fitVariable at the current index. The loop uses
        ' position zero instead of the index whenever an argument holds only one value.
        ' FitCurves passes the curve counter as the index.
        Dim copy As rmathif.FitArgument() = New rmathif.FitArgument(originalFitArguments.Length - 1) {}
        Dim argument As rmathif.FitArgument
        Dim originalFitArgument As rmathif.FitArgument
        For i As Integer = 0 To originalFitArguments.Length - 1
            originalFitArgument = originalFitArguments(i)
            Dim valueIndex As Integer = index
            If originalFitArgument.fitVariable.Length = 1 Then
                valueIndex = 0
            End If
            ' A one-element array is built for every argument. FitCurves relies on this when it
            ' reads per-curve and constant results at position 0.
            argument = New rmathif.FitArgument(originalFitArgument.name, originalFitArgument.argumentType, New Double() {originalFitArgument.fitVariable(valueIndex)}, originalFitArgument.allowNegative)
            copy(i) = argument

        Next
        Return copy
    End Function


    ''' <summary>
    ''' Add or replace id value for a specific curve
    ''' </summary>
    ''' <param name="curveName">Name of curve</param>
    ''' <param name="perSetId">Id value</param>
    Friend Sub AddPersetId(ByVal curveName As String, ByVal perSetId As Integer)
        ' Hashtable.Add throws on an existing key, so an old id for the curve is removed before
        ' the new one is added. Calling this twice for the same curve leaves only the last id.
        If _perSetHash.ContainsKey(curveName) Then
            _perSetHash.Remove(curveName)
        End If
        _perSetHash.Add(curveName, perSetId)
        _isDirty = True
    End Sub

    ''' <summary>
    ''' Remove all perset ids.
    ''' </summary>
    Friend Sub ClearPerSetIds()
        ' A new table is created instead of clearing the existing one. Anyone still holding the
        ' table returned by PerSetIds keeps the old entries.
        _perSetHash = New Hashtable()
    End Sub

    ''' <summary>
    ''' Get the default value for the specified model with the specified name.
    ''' </summary>
    ''' <param name="model">ReversedKinetics model to use</param>
    ''' <param name="name">Argument name</param>
    ''' <returns>Default value</returns>
    Friend Function GetDefaultFitVariableValue(ByVal model As ReversedKineticFitModel, ByVal name As String) As Double
        ' Default arguments are built fresh for the requested model on each call, so user edits to
        ' _arguments never affect the value returned. An unknown model throws before any lookup.
        Dim args As rmathif.FitArgument()
        Select Case model
            Case ReversedKineticFitModel.ReversedKineticsOneToOne
                args = FitArgumentsOneToOne()
            Case ReversedKineticFitModel.ReversedKineticsOneToOneFlexT
                args = FitArgumentsOneToOneFlexT()
            Case ReversedKineticFitModel.ReversedKineticsOneToTwo
                args = FitArgumentsOneToTwo()
            Case ReversedKineticFitModel.ReversedKineticsOneToTwoFlexT
                args = FitArgumentsOneToTwoFlexT()
            Case Else
                Throw New ReversedKineticException(ReversedKineticException.KineticExceptionType.UnknownFitModel)
        End Select
        ' The name must match exactly. The first default value of that argument is returned, and 0
        ' when no argument of the model has that name.
        For i As Integer = 0 To args.Length - 1
            If args(i).name.Equals(name) Then
                Return args(i).fitVariable(0)
            End If
        Next
        ' should not come to this.
        Return 0
    End Function

    ''' <summary>
    ''' Get Array with FitArgument with default values.
    ''' </summary>
    ''' <param name="model">ReversedKinetics model to use</param>
    ''' <returns>Default fit arguments</returns>
    Friend Function GetDefaultFitValues(ByVal model As ReversedKineticFitModel) As rmathif.FitArgument()
        ' Each call returns a newly built argument array. Callers can change the result freely
        ' without affecting later defaults or the current fit.
        Select Case model
            Case ReversedKineticFitModel.ReversedKineticsOneToOne
                Return FitArgumentsOneToOne()
            Case ReversedKineticFitModel.ReversedKineticsOneToOneFlexT
                Return FitArgumentsOneToOneFlexT()
            Case ReversedKineticFitModel.ReversedKineticsOneToTwo
                Return FitArgumentsOneToTwo()
            Case ReversedKineticFitModel.ReversedKineticsOneToTwoFlexT
                Return FitArgumentsOneToTwoFlexT()
            Case Else
                Throw New ReversedKineticException(ReversedKineticException.KineticExceptionType.UnknownFitModel)
        End Select
    End Function

    ''' <summary>
    ''' Find a parameter in the FitArgument array and if found replace it with the value given.
    ''' </summary>
    ''' <param name="argName">Name of parameter</param>
    ''' <param name="value">Value to set parameter to</param>
    ''' <returns>True if successful, false otherwise</returns>
    ''' All fitVariables are set to the same value
    Friend Function UpdateFitArgument(ByVal argName As String, ByVal value As Double) As Boolean
        Dim fa As rmathif.FitArgument
        ' Every entry of the argument's value array gets the same value, and its length stays as
        ' it was. For kd with {1E-3, 2E-3, 3E-3}, UpdateFitArgument("kd", 5E-3) leaves {5E-3,
        ' 5E-3, 5E-3}. The element is assigned back to the array, which keeps the change whether
        ' FitArgument is a class or a structure.
        For i As Integer = 0 To _arguments.Length - 1
            If _arguments(i).name.Equals(argName) Then
                fa = _arguments(i)
                For j As Integer = 0 To fa.fitVariable.Length - 1
                    fa.fitVariable(j) = value
                Next
                _arguments(i) = fa
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Find a parameter in the FitArgument array and if found replace it with the value given and the scope.
    ''' </summary>
    ''' <param name="argName">Name of parameter</param>
    ''' <param name="scope">Scope of parameter</param>
    ''' <param name="value">Value to set parameter to</param>
    ''' <returns>True if successful, false otherwise</returns>
    Friend Function UpdateFitArgument(ByVal argName As String, ByVal scope As rmathif.FitArgument.FitArgumentType, ByVal value As Double) As Boolean
        Dim fa As rmathif.FitArgument
        For i As Integer = 0 To _arguments.Length - 1
            If _arguments(i).name.Equals(argName) Then
                fa = _arguments(i)
                For j As Integer = 0 To fa.fitVariable.Length - 1
                    fa.fitVariable(j) = value
                Next
                ' The scope changes, but fitVariable is not resized. An argument switched from
                ' DataSet to PerCurve keeps its single value until new start values are assigned.
                fa.argumentType = scope
                _arguments(i) = fa
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Get initial value from FitArgument with specified name.
    ''' </summary>
    ''' <param name="argName">Name of parameter</param>
    ''' <param name="value">Initial value</param>
    ''' <returns>True if successful, false if no FitArgument with specified name or no initial value.</returns>
    Friend Function GetFitArgumentValue(ByVal argName As String, ByRef value As Double()) As Boolean
        For Each fa As rmathif.FitArgument In _arguments
            If fa.name.Equals(argName) Then
                ' The argument's own array is returned, so writing into it changes the stored
                ' start values. When no argument has the name, value is set to {0} and False is
                ' returned.
                value = fa.fitVariable
                Return True
            End If
        Next
        value = New Double() {0}
        Return False
    End Function

    ''' <summary>
    ''' Remove a Change in Concentration with the specific curve name and absolute time point.
    ''' </summary>
    ''' <param name="curveName">Name of curve</param>
    ''' <param name="timePoint">Time since start of area in question</param>
    ''' <returns>True is removed or object does not exist, false otherwise</returns>
    Friend Function ConcentrationChangeRemove(ByVal curveName As String, ByVal timePoint As Double) As Boolean
        ' A curve with no entry or an empty list counts as removed, so callers get True without
        ' any change.
        Dim changeList As ArrayList = CType(_concentrationChanges(curveName), ArrayList)
        If changeList Is Nothing OrElse changeList.Count = 0 Then
            Return True
        End If

        Dim updateConc As New ConcentrationChange(timePoint, 0)
        ' BinarySearch needs the list sorted by time, which ConcentrationChangeAdd,
        ' ConcentrationChangeUpdate and LoadXML keep by calling Sort. A negative result is the
        ' bitwise complement of the insertion index, so -1 means timePoint lies before the first
        ' stored change.
        Dim indexToUpdate As Integer = changeList.BinarySearch(updateConc)
        ' Only matches at index 1 or higher are removed. A match at index 0, the earliest change,
        ' falls through to the final Return True without being removed, so a curve's first change
        ' stays in place.
        If indexToUpdate > 0 Then
            ' in the middle or
            changeList.RemoveAt(indexToUpdate)
            _isDirty = True
            Return True
        ElseIf indexToUpdate = -1 Then
            ' First element, check if it's the first time point. Must at list have a value at the starting point
            Dim cc As ConcentrationChange = CType(changeList(0), ConcentrationChange)
            ' In this branch nothing is removed. False is returned when the first stored change
            ' sits exactly at the curve's XMin, and True otherwise. GetCurve has to find the curve
            ' here, or the XMin access fails.
            If cc IsNot Nothing AndAlso cc.TimePoint = GetCurve(curveName).XMin Then
                Return False
            End If
            Return True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Update a Change in Concentration with the specific curve name and absolute time point. If the time point
    ''' does not exists and addMissing is true, it will be added.
    ''' </summary>
    ''' <param name="curveName">Name of curve</param>
    ''' <param name="timePoint">Time since start of area in question</param>
    ''' <param name="value">Concentration value at this time point</param>
    ''' <param name="addMissing">True: Update the concentration change if it already exists. False: update only if the time point already exists.</param>
    Friend Sub ConcentrationChangeUpdate(ByVal curveName As String, ByVal timePoint As Double, ByVal value As Double, ByVal addMissing As Boolean)
        ' A change list must already exist for the curve. When the time point is found, the stored
        ' object is edited in place; ConcentrationChange is a reference type, as the IsNot Nothing
        ' test in ConcentrationChangeRemove shows, so the list sees the new concentration.
        Dim changeList As ArrayList = CType(_concentrationChanges(curveName), ArrayList)
        Dim updateConc As New ConcentrationChange(timePoint, value)
        Dim indexToUpdate As Integer = changeList.BinarySearch(updateConc)
        If indexToUpdate >= 0 Then
            updateConc = CType(changeList(indexToUpdate), ConcentrationChange)
            updateConc.Concentration = value
        ElseIf addMissing Then
            updateConc.Concentration = value
            changeList.Add(updateConc)
            changeList.Sort()
        End If
        ' The evaluation is marked changed even when the time point was missing and nothing was
        ' added.
        _isDirty = True
    End Sub

    ''' <summary>
    ''' Add Change in Concentration to the curve.
    ''' </summary>
    ''' <param name="curve">Curve with concentration change</param>
    ''' <param name="timePoint">Time since start of area in question</param>
    ''' <param name="concentration">Concentration for the curve</param>
    ''' Time point depends on XAxisUnits in Run object.
    Friend Sub ConcentrationChangeAdd(ByVal curve As Curve, ByVal timePoint As Double, ByVal concentration As Double)
        ' The range check uses the curve's XMin and XMax in the current x-axis unit, before the
        ' time is scaled. A time outside the curve throws a KineticException that names the curve.
        If timePoint < curve.XMin OrElse timePoint > curve.XMax Then
            Throw New KineticException(KineticException.KineticExceptionType.ConcentrationChangeOutsideCurve, curve.Name)
        End If
        ' The stored time point is the given time multiplied by Run.GetXUnitScaleValue for the
        ' current unit. LoadXML applies the same factor to version 1 files, and CreateFitCurves
        ' compares stored times with X values after switching the unit to seconds.
        Dim newConc As New ConcentrationChange(timePoint * Run.GetXUnitScaleValue(XAxisUnit), concentration)
        Dim changeList As ArrayList
        If _concentrationChanges.ContainsKey(curve.Name) Then
            changeList = CType(_concentrationChanges(curve.Name), ArrayList)
            Dim c As ConcentrationChange
            For Each o As Object In changeList
                c = CType(o, ConcentrationChange)
                ' Duplicates are detected by exact Double equality of the scaled times. Two
                ' requests that differ only by rounding are both accepted.
                If c.TimePoint = newConc.TimePoint Then
                    Throw New KineticException(KineticException.KineticExceptionType.OneConcentrationChangePerTimePointAllowed, curve.Name)
                End If
            Next

            changeList.Add(newConc)
            changeList.Sort()
        Else
            changeList = New ArrayList()
            changeList.Add(newConc)
            _concentrationChanges.Add(curve.Name, changeList)
        End If
        _isDirty = True
    End Sub

    ''' <summary>
    ''' Remove all results form the object
    ''' </summary>
    Friend Sub ClearFittedResults()
        ' New collections replace the old ones, so references handed out earlier through
        ' FitResults still point at the previous results. FitCurves adds to these collections when
        ' it runs next.
        _fittedReversedKineticCurves = New ArrayList()
        _residualCurves = New ArrayList()
        _reversedKineticResults = New Hashtable()
        _hasResults = False
    End Sub

    ''' <summary>
    ''' Perform the fit.
    ''' </summary>
    ''' <param name="progressform">Form to show the progress of fiting in.</param>
    Friend Sub FitCurves(ByVal progressform As ProgressForm)
        Dim curvesToFit As New ArrayList()
        Dim xycCurve As New rmathif.CurveXYC()
        Dim originalCurve As Curve = Nothing
        Dim dimension As String = Nothing
        Dim setName As String = Nothing

        _progressForm = progressform
        ' Without arguments there is nothing to start from, so the fit stops with
        ' FitArgumentsMissing before any curve is built or the GUI is disabled.
        If _arguments Is Nothing OrElse _arguments.Length = 0 Then
            Throw New KineticException(KineticException.KineticExceptionType.FitArgumentsMissing)
        End If
        ' One fit curve is built per visible base curve, with the concentration for every point.
        ' The loop below visits them in that order, and ci counts them.
        curvesToFit = CreateFitCurves()
        Dim fitModel As rmathif.RMath.targetfcn
        ' Each evaluation model maps one to one onto the fitter's target function. Any other value
        ' throws UnknownFitModel.
        Select Case _reversedKineticModel
            Case ReversedKineticFitModel.ReversedKineticsOneToOne
                fitModel = rmathif.RMath.targetfcn.ReverseKineticsOneOne
            Case ReversedKineticFitModel.ReversedKineticsOneToOneFlexT
                fitModel = rmathif.RMath.targetfcn.ReverseKineticsOneOneFlexT
            Case ReversedKineticFitModel.ReversedKineticsOneToTwo
                fitModel = rmathif.RMath.targetfcn.ReverseKineticsOneTwo
            Case ReversedKineticFitModel.ReversedKineticsOneToTwoFlexT
                fitModel = rmathif.RMath.targetfcn.ReverseKineticsOneTwoFlexT
            Case Else
                Throw New ReversedKineticException(ReversedKineticException.KineticExceptionType.UnknownFitModel)
        End Select
        ' Only the fitted curve list is renewed here. _reversedKineticResults is not cleared, so
        ' results are added after any list already stored under the same fitted curve name unless
        ' ClearFittedResults ran first.
        _fittedReversedKineticCurves = New ArrayList()
        Dim curveFitArguments As rmathif.FitArgument()
        Dim ci As Integer = 0 ' current curve id
        ' Every visible curve is fitted on its own, with a new RMath instance and a one-curve
        ' list. The curve counter ci chooses which start value each argument contributes, so value
        ' i belongs to the i-th visible curve.
        For Each c As rmathif.CurveXYC In curvesToFit
            xycCurve = c
            _fitter = New rmathif.RMath("<RMATH_LICENSE_CODE>")
            Dim fitCurveList As New ArrayList()
            fitCurveList.Add(xycCurve)
            _fitResults = False
            ' The copy is scaled, not _arguments, so the stored start values stay in their real
            ' units across repeated fits.
            curveFitArguments = CopyFitArguments(_arguments, ci)
            ScaleFitArguments(curveFitArguments)
            ci += 1
            ' The format items are given in reverse order: {1} is ci after the increment and {0}
            ' the total. The first of three curves shows "Calculating curve fit 1 of 3...".
            _progressForm.Text = String.Format("Calculating curve fit {1} of {0}...", curvesToFit.Count.ToString(), ci.ToString())
            ' If FitPrepare rejects the arguments or curve, a KineticException is thrown before
            ' the GUI is disabled for this curve.
            If Not _fitter.FitPrepare(curveFitArguments, fitCurveList, fitModel, _yaxisLabel) Then
                Throw New KineticException(KineticException.KineticExceptionType.FitFailed)
            End If
            ' _doingFit is set before FitStart, so a Finished or Aborted event raised at any point
            ' after the start clears it rather than being overwritten afterwards.
            _reversedKineticsMainGUI.EnableGUI(False)
            _doingFit = True
            _fitter.FitStart()

            ' The loop polls every 500 ms and calls Application.DoEvents, so the progress form and
            ' its Abort button keep handling messages while the fitter runs. The loop ends only
            ' when _fitter_Finished or _fitter_Aborted clears _doingFit.
            While _doingFit
                Application.DoEvents()
                System.Threading.Thread.Sleep(500)
            End While

            Dim fittedArguments As New ArrayList()
            ' _fitResults is True only when the Finished handler ran. After an abort, no fitted
            ' curve or argument result is stored for this curve.
            If _fitResults Then
                _hasResults = True

                ' Each display curve from the fitter becomes a Curve named after its id plus
                ' FITTED_SUFFIX. Its X values are divided by the x-unit scale, turning the seconds
                ' used for fitting back into the evaluation's current x-axis unit.
                For Each c1 As rmathif.CurveXYC In _fitter.GetDisplayCurves
                    xycCurve = c1
                    originalCurve = New Curve(xycCurve.id & FITTED_SUFFIX, "Kinetic fit to curve " & xycCurve.id, ID, Color.Black)
                    originalCurve.AppendDataRange(xycCurve.x, xycCurve.y)
                    originalCurve.ScaleX(1 / (Run.GetXUnitScaleValue(XAxisUnit)))
                    _fittedReversedKineticCurves.Add(originalCurve)
                Next
                ' The final arguments come back in the scaled units set by ScaleFitArguments.
                ' Every value and error is multiplied by fa.scale below to return to real units.
                curveFitArguments = _fitter.FinalFitArguments
                Dim fitResult As Result = Nothing
                Dim variableCounter As Integer
                For Each fa As rmathif.FitArgument In curveFitArguments
                    ' The counter is reset for every argument. Per-curve and constant results
                    ' therefore read position 0, the single value each argument carried into this
                    ' curve's fit.
                    variableCounter = 0
                    Select Case fa.argumentType
                        Case rmathif.FitArgument.FitArgumentType.Global
                            ' Suppose ka started at 2E+05. Then scale is 2E+05, so a fitted value
                            ' of 1.5 is reported as 3E+05 and an error of 0.1 as 2E+04.
                            fitResult = New Result(fa.name, fa.fitVariable(0) * fa.scale, fa.unit, fa.errorMeasures(0) * fa.scale, Result.Scope.Global)
                        Case rmathif.FitArgument.FitArgumentType.Local
                            fitResult = New Result(fa.name, fa.fitVariable(variableCounter) * fa.scale, fa.unit, fa.errorMeasures(variableCounter) * fa.scale, Result.Scope.Local)
                            variableCounter += 1
                        ' Constant arguments are reported with error 0 and HasErrorMeasure False.
                        ' Tables built with ShowErrors on therefore show no error term for them.
                        Case rmathif.FitArgument.FitArgumentType.Constant
                            fitResult = New Result(fa.name, fa.fitVariable(variableCounter) * fa.scale, fa.unit, fa.errorMeasures(variableCounter) * fa.scale, Result.Scope.Constant)
                            fitResult.ErrorMeasure = 0
                            fitResult.HasErrorMeasure = False
                            variableCounter += 1
                        Case rmathif.FitArgument.FitArgumentType.PerSet
                            ' originalCurve is the last fitted curve created above. Its name
                            ' without the suffix looks up the curve's set id in _perSetHash. The
                            ' copy for this curve carries a single value, read at position 0.
                            setName = originalCurve.Name.Replace(FITTED_SUFFIX, "")
                            fitResult = New Result(fa.name, fa.fitVariable(0) * fa.scale, fa.unit, fa.errorMeasures(0) * fa.scale, Result.Scope.PerSet)
                    End Select
                    ' Results are grouped under the fitted curve name, which is the key
                    ' SaveToolXML writes and the row label of the result tables.
                    If _reversedKineticResults.ContainsKey(originalCurve.Name) Then
                        fittedArguments = CType(_reversedKineticResults(originalCurve.Name), ArrayList)
                        fittedArguments.Add(fitResult)
                    Else
                        fittedArguments = New ArrayList()
                        fittedArguments.Add(fitResult)
                        _reversedKineticResults.Add(originalCurve.Name, fittedArguments)
                    End If
                    ' The unit of any Bmax-family argument, squared, becomes the dimension of the
                    ' Chi2 result. The variable keeps its last value across arguments and curves,
                    ' and stays Nothing until such an argument appears.
                    If fa.name.Equals("Bmax") OrElse fa.name.Equals("Bmax1") OrElse fa.name.Equals("Bmax1OverBmax2") OrElse fa.name.Equals("Bmax2") Then
                        dimension = fa.unit & "^2"
                    End If
                Next
            End If
            ' Chi2 is added to fittedArguments. When the fit did not finish, that is the empty
            ' list created before the If, which is not stored anywhere.
            fittedArguments.Add(New Result("Chi2", _fitter.GetCHI2, dimension))

            IsDirty = True
        Next
        ' Residuals are added only after every curve has been fitted, then the GUI is enabled
        ' again.
        CalculateResiduals()
        _reversedKineticsMainGUI.EnableGUI(True)
    End Sub

#Region "private methods"
    Private Sub DebugPrintArguments(ByVal args As rmathif.FitArgument())

        For Each arg As rmathif.FitArgument In args
            For Each oneDouble As Double In arg.fitVariable
            Next
        Next
    End Sub

    Private Sub UpdateResultsWithKD()
        Dim resultsList As ArrayList
        Dim ka, kd, ka2, kd2 As Boolean
        Dim ncr1 As Integer = 0, ncr2 As Integer = 0
        Dim secondDone As Boolean
        Dim ka_res As Result = Nothing
        Dim ka2_res As Result = Nothing
        Dim kd1_res As Result = Nothing
        Dim kd2_res As Result = Nothing
        Dim kd_res As Result
        ' For each curve's result list, the rate results are found by name and a KD result is
        ' inserted right after the later of each ka/kd pair, so the list grows by one or two
        ' entries. The found Result references are declared outside the loop, and the flags, which
        ' are reset per curve, decide whether they are used.
        For Each o As Object In _reversedKineticResults.Values
            resultsList = CType(o, ArrayList)
            ' is ka1 and kd1 available
            ka = False
            kd = False
            ka2 = False
            kd2 = False
            secondDone = False
            Select Case _reversedKineticModel
                ' In the one-to-two models, ncr1 ends at the index of whichever of ka1 and kd1
                ' came later, and ncr2 does the same for ka2 and kd2. Names are matched with
                ' Contains, so "ka1Overka2" counts as ka1.
                Case ReversedKineticFitModel.ReversedKineticsOneToTwo, ReversedKineticFitModel.ReversedKineticsOneToTwoFlexT
                    For i As Integer = 0 To resultsList.Count - 1
                        kd_res = CType(resultsList(i), Result)
                        If kd_res.Name.Contains("ka1") Then
                            ka_res = kd_res
                            ka = True
                            ncr1 = i
                        ElseIf kd_res.Name.Contains("kd1") Then
                            kd1_res = kd_res
                            kd = True
                            ncr1 = i
                        ElseIf kd_res.Name.Contains("ka2") Then
                            ka2_res = kd_res
                            ka2 = True
                            ncr2 = i
                        ElseIf kd_res.Name.Contains("kd2") Then
                            kd2_res = kd_res
                            kd2 = True
                            ncr2 = i
                        End If
                    Next
                    If ka Then
                        If kd Then
                            kd_res = CalculateKDResult(ka_res, kd1_res)
                            resultsList.Insert(ncr1 + 1, kd_res)
                            secondDone = True
                        End If
                    End If
                    If ka2 Then
                        If kd2 Then
                            kd_res = CalculateKDResult(ka2_res, kd2_res)
                            ' If the first KD was inserted, everything after it moved one place,
                            ' so ncr2 is incremented to keep the second KD right after its pair.
                            ' This assumes the ka2/kd2 results follow the ka1/kd1 results in the
                            ' list.
                            If secondDone Then
                                ncr2 = ncr2 + 1
                            End If
                            resultsList.Insert(ncr2 + 1, kd_res)
                        End If
                    End If

                Case Else
                    ' Single-pair models match any name containing "ka" or "kd" and insert one KD
                    ' after the later of the two.
                    For i As Integer = 0 To resultsList.Count - 1
                        kd_res = CType(resultsList(i), Result)
                        If kd_res.Name.Contains("ka") Then
                            ka_res = kd_res
                            ka = True
                            ncr1 = i
                        ElseIf kd_res.Name.Contains("kd") Then
                            kd1_res = kd_res
                            kd = True
                            ncr1 = i
                        End If
                    Next
                    If ka Then
                        If kd Then
                            kd_res = CalculateKDResult(ka_res, kd1_res)
                            resultsList.Insert(ncr1 + 1, kd_res)
                        End If
                    End If
            End Select
        Next
        Return
    End Sub

    Private Function CalculateKDResult(ByVal kaRes As Result, ByVal kdRes As Result) As Result
        Dim kd, kdError As Double
        Dim kdName As String
        ' The KD name follows the last character of the ka name: "ka1" gives "KD1", "ka2" gives
        ' "KD2", and anything else gives "KD".
        If kaRes.Name.EndsWith("1") Then
            kdName = "KD1"
        ElseIf kaRes.Name.EndsWith("2") Then
            kdName = "KD2"
        Else
            kdName = "KD"
        End If
        ' KD is kd divided by ka. With ka 1E+05 ± 1E+04 and kd 1E-03 ± 1E-04, KD is 1E-08. The
        ' upper bound (1.1E-03 / 9E+04) is about 1.222E-08 and the lower bound (9E-04 / 1.1E+05)
        ' about 0.818E-08. The reported error is half the distance between the bounds, about
        ' 2.02E-09.
        kd = kdRes.Value / kaRes.Value
        ' calculate the errors between the min and max and use that
        kdError = ((kdRes.Value + kdRes.ErrorMeasure) / (kaRes.Value - kaRes.ErrorMeasure)) - kd
        kdError = kdError + (kd - ((kdRes.Value - kdRes.ErrorMeasure) / (kaRes.Value + kaRes.ErrorMeasure)))
        ' kd error and mean of the two
        kdError = kdError / 2
        Dim scope As Result.Scope
        ' The result takes the larger of the two scopes by enum value. A global ka combined with a
        ' local kd gives whichever of the two Scope members has the higher number.
        If kdRes.ResultScope > kaRes.ResultScope Then
            scope = kdRes.ResultScope
        Else
            scope = kaRes.ResultScope
        End If
        Return New Result(kdName, kd, "M", kdError, scope)
    End Function

    Private Function Calculate2StateKDResult(ByVal ka1 As Result, ByVal kd1 As Result, ByVal ka2 As Result, ByVal kd2 As Result) As Result
        Dim kd, kdError, up, low As Double
        Dim kdName As String = "KD"
        ' The combined constant is the product of both ratios. With kd1/ka1 = 1E-03 / 1E+05 and
        ' kd2/ka2 = 4/2, KD is 1E-08 × 2 = 2E-08. up and low combine the error extremes the same
        ' way, and the error is half their distance.
        kd = kd1.Value / ka1.Value * (kd2.Value / ka2.Value)
        up = (kd1.Value + kd1.ErrorMeasure) / (ka1.Value - ka1.ErrorMeasure) * (kd2.Value + kd2.ErrorMeasure) / (ka2.Value - ka2.ErrorMeasure)
        low = (kd1.Value - kd1.ErrorMeasure) / (ka1.Value + ka1.ErrorMeasure) * (kd2.Value - kd2.ErrorMeasure) / (ka2.Value + ka2.ErrorMeasure)
        ' calculate the errors between the min and max and use that
        kdError = up - kd
        kdError = kdError + (kd - low)
        ' kd error and mean of the two
        kdError = kdError / 2

        Dim scope As Result.Scope = Result.Scope.Constant
        Dim scopeNumbers As Integer() = New Integer(3) {}
        scopeNumbers(0) = CInt(ka1.ResultScope)
        scopeNumbers(1) = CInt(kd1.ResultScope)
        scopeNumbers(2) = CInt(ka2.ResultScope)
        scopeNumbers(3) = CInt(kd2.ResultScope)
        ' order refers to the same array as scopeNumbers, so the in-place sort leaves the highest scope
        ' number last. The returned result takes that scope.
        Dim order As Integer() = scopeNumbers
        Array.Sort(order)
        Dim scopeNumber As Integer = order(order.Length - 1)
        scope = CType(scopeNumber, Result.Scope)

        Return New Result(kdName, kd, "M", kdError, scope)
    End Function

    ''' <summary>
    ''' Scale the array so that the first value for each fitvariable array is closer to one. This improves the chances of
    ''' a good fit
    ''' </summary>
    ''' <param name="arguments">Argument array to be scaled.</param>
    Private Sub ScaleFitArguments(ByRef arguments As rmathif.FitArgument())

        ' Each argument is divided by its own first value, and that value is kept in scale for
        ' FitCurves to multiply back. For {2E+05, 4E+05} the scale is 2E+05 and the values become
        ' {1, 2}. A first value of 0 uses scale 1 to avoid division by zero.
        Dim scale As Double = 1
        For i As Integer = 0 To arguments.Length - 1
            scale = arguments(i).fitVariable(0)
            If scale = 0 Then
                scale = 1
            End If
            arguments(i).scale = scale
            For j As Integer = 0 To arguments(i).fitVariable.Length - 1
                arguments(i).fitVariable(j) = arguments(i).fitVariable(j) / scale
            Next
        Next

    End Sub

    Private Function CreateFitCurves() As ArrayList
        Dim concChangeTime As Double
        Dim conc As Double
        Dim cci As Integer
        Dim fitYValue As Double
        Dim concChanges As ArrayList
        Dim curve As Curve
        Dim originalXUnit As Run.XAxisUnits
        Dim rmathCurve As rmathif.CurveXYC

        Dim rmathCurves As New ArrayList()
        rmathCurve = New rmathif.CurveXYC()

        ' The x-axis unit is switched to seconds while the fit data is built and restored at the
        ' end, because stored concentration times are compared with these X values. An exception
        ' inside the loop skips the restore.
        originalXUnit = XAxisUnit
        SetXAXisUnit(Run.XAxisUnits.Seconds)

        For Each o As Object In _curves
            ' The change list is looked up by curve name before the visibility test. A curve
            ' without changes gets Nothing and keeps concentration 0 for all its points.
            concChanges = CType(_concentrationChanges(CType(o, Curve).Name), ArrayList)
            curve = CType(o, Curve)
            conc = 0

            ' Only visible curves become fit curves. Hidden curves are skipped, so their start
            ' values must be absent too, which GetStartValueArray ensures by counting visible
            ' curves only.
            If curve.Visible Then
                rmathCurve = New rmathif.CurveXYC()
                rmathCurve.id = curve.Name
                ' A curve with a per-set id carries it as subSetID. A curve without one keeps the
                ' CurveXYC default.
                If _perSetHash.ContainsKey(curve.Name) Then
                    rmathCurve.subSetID = CInt(_perSetHash(curve.Name))
                End If
                cci = 0 ' current concentration change
                ' Double.MaxValue as the next change time means no change is pending, so no X
                ' value can reach it. The first change is loaded when the list has any.
                concChangeTime = Double.MaxValue
                If concChanges IsNot Nothing AndAlso concChanges.Count > 0 Then
                    concChangeTime = CType(concChanges(cci), ConcentrationChange).TimePoint
                End If

                For i As Integer = 0 To curve.XArray.Length - 1

                    ' Take X = {0, 10, 20, 30} and changes at 0 (conc 0) and 15 (conc 5E-09). At X
                    ' 0 the exact hit sets conc 0, with no extra point since i is 0. At X 20 the
                    ' passed change adds a point at 15 with the new conc, then 20 and 30 carry
                    ' 5E-09. A change exactly at 20 would instead add 19.99 with the old conc
                    ' first.
                    If curve.XArray(i) = concChangeTime Then
                        ' concentration change is exactly on a point
                        If i > 0 Then
                            ' insert time slightly before concchange
                            rmathCurve.Add(curve.XArray(i) - ((curve.XArray(i) - curve.XArray(i - 1)) / 1000), -1.234E+56, conc)
                        End If
                        ' After a hit the concentration switches and the next change time is
                        ' loaded. After the last change, Double.MaxValue stops any further
                        ' comparison, so one change is consumed per data point.
                        conc = CType(concChanges(cci), ConcentrationChange).Concentration
                        cci += 1
                        If cci <= concChanges.Count - 1 Then
                            concChangeTime = CType(concChanges(cci), ConcentrationChange).TimePoint
                        Else
                            concChangeTime = Double.MaxValue
                        End If

                    ElseIf curve.XArray(i) > concChangeTime Then
                        ' concentration change in between this and last timepoints
                        ' divide the data point in curves with different concentrations.
                        conc = CType(concChanges(cci), ConcentrationChange).Concentration
                        ' The extra point sits exactly at the change time. It has the new
                        ' concentration and the same y value that the loop below substitutes for a
                        ' Y of Double.MaxValue.
                        rmathCurve.Add(concChangeTime, -1.234E+56, conc)
                        cci += 1
                        If cci <= concChanges.Count - 1 Then
                            concChangeTime = CType(concChanges(cci), ConcentrationChange).TimePoint
                        Else
                            concChangeTime = Double.MaxValue
                        End If
                    End If
                    ' Points whose Y is Double.MaxValue are passed to the fitter with the same y
                    ' value used for the inserted points. All other Y values are passed unchanged.
                    If curve.YArray(i) = Double.MaxValue Then
                        fitYValue = -1.234E+56
                    Else
                        fitYValue = curve.YArray(i)
                    End If
                    ' Every original point is kept, with the concentration in force at its time,
                    ' so the fit curve has the original points plus one per change.
                    rmathCurve.Add(curve.XArray(i), fitYValue, conc)
                Next
                rmathCurves.Add(rmathCurve)
            End If
        Next
        ' The original unit is restored before returning, so the evaluation's visible x-axis is
        ' unchanged by building fit curves.
        SetXAXisUnit(originalXUnit)
        Return rmathCurves
    End Function

    ''' <summary>
    ''' Find the values for a parameter in the configuration file
    ''' </summary>
    ''' <param name="model">ReversedKineticFitModel to look for parameter settings</param>
    ''' <param name="argumentName">Name of parameter to get</param>
    ''' <param name="defaultFitParameters">Default settings for the parameter (returned by reference)</param>
    ''' <returns>true if info was found. false otherwise</returns>
    Private Function GetConfigParameters(ByVal model As ReversedKineticFitModel, ByVal argumentName As String, ByRef defaultFitParameters As DefaultFitParameter) As Boolean
        ' Configuration is read in two levels: the section table keyed by model name, then that
        ' model's table keyed by argument name. A missing section, model or argument returns False
        ' and leaves the ByRef value unchanged.
        If _configuration Is Nothing Then
            Return False
        End If
        Dim fitMethodHash As Hashtable = CType(_configuration(model.ToString()), Hashtable)
        If fitMethodHash Is Nothing Then
            Return False
        End If

        Dim defs As DefaultFitParameter = CType(fitMethodHash(argumentName), DefaultFitParameter)
        If defs Is Nothing Then
            Return False
        End If
        ' A clone is returned, so callers can change the defaults without altering the shared
        ' configuration table.
        defaultFitParameters = CType(defs.Clone(), DefaultFitParameter)

        Return True
    End Function

    ''' <summary>
    ''' Find the values for a parameter in the configuration file
    ''' </summary>
    ''' <param name="model">ReversedKineticFitModel to look for parameter settings</param>
    ''' <param name="argumentName">Name of parameter to get</param>
    ''' <param name="valueType">Value type to set the default value to (e.g. "Xmid")</param>
    ''' <param name="scope">Scope to use as defaults.</param>
    ''' <param name="allowNegative">Set to true if negative values are allowed</param>
    ''' <returns>true if info was found. false otherwise</returns>
    Private Function GetConfigParameters(ByVal model As ReversedKineticFitModel, ByVal argumentName As String, ByRef valueType As String, ByRef scope As rmathif.FitArgument.FitArgumentType, ByRef allowNegative As Boolean) As Boolean
        ' The defaults are unpacked into three ByRef outputs. On False, valueType, scope and
        ' allowNegative keep the values the caller passed in.
        Dim defs As DefaultFitParameter = Nothing
        Dim success As Boolean = GetConfigParameters(model, argumentName, defs)
        If success Then
            valueType = defs.Value
            scope = defs.Scope
            allowNegative = defs.AllowNegative
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Text that [Global].StringToDouble accepts is returned as that number. Otherwise a keyword
    ''' picks a value from this curve. For X from 0 to 200, "Xmid" gives 100 and "1/Xmid" gives
    ''' 0.01. A midpoint of 0 makes the 1/ forms give infinity by Double division, and unknown text
    ''' gives NaN.
    ''' </summary>
    Private Function GetNumericalValue(ByVal valueType As String, ByVal curve As Curve) As Double
        Dim val As Double
        If [Global].StringToDouble(valueType, val, True) Then
            Return val
        End If
        Select Case valueType
            Case "Xmin", "Cmin"
                Return curve.XMin
            Case "Xmax", "Cmax"
                Return curve.XMax
            Case "Xmid", "Cmid"
                Return ((curve.XMin + curve.XMax) / 2)
            Case "Ymin"
                Return curve.YMin
            Case "Ymax"
                Return curve.YMax
            Case "Ymid"
                Return ((curve.YMin + curve.YMax) / 2)
            Case "1/Xmid", "1/Cmid"
                Return 1 / ((curve.XMin + curve.XMax) / 2)
            Case "1/Ymid"
                Return 1 / ((curve.YMin + curve.YMax) / 2)
            Case Else
                Return Double.NaN
        End Select
    End Function

    ''' <summary>
    ''' Same keywords as the per-curve overload, but the bounds are taken over all base curves,
    ''' visible or not. For curves spanning 0–100 and 50–300, "Xmid" gives 150.
    ''' </summary>
    Private Function GetNumericalValue(ByVal valueType As String) As Double
        Dim val As Double
        If [Global].StringToDouble(valueType, val, True) Then
            Return val
        End If
        ' The starting extremes are chosen so that any curve replaces them. With no base curves
        ' they stay, and "Xmin" returns Double.MaxValue.
        Dim xMax As Double = Double.MinValue
        Dim xMin As Double = Double.MaxValue
        Dim yMax As Double = Double.MinValue
        Dim yMin As Double = Double.MaxValue
        For Each curve As Curve In Curves(True)
            If curve.XMax > xMax Then
                xMax = curve.XMax
            End If
            If curve.XMin < xMin Then
                xMin = curve.XMin
            End If
            If curve.YMax > yMax Then
                yMax = curve.YMax
            End If
            If curve.YMin < yMin Then
                yMin = curve.YMin
            End If
        Next
        Select Case valueType
            Case "Xmin", "Cmin"
                Return xMin
            Case "Xmax", "Cmax"
                Return xMax
            Case "Xmid", "Cmid"
                Return ((xMin + xMax) / 2)
            Case "Ymin"
                Return yMin
            Case "Ymax"
                Return yMax
            Case "Ymid"
                Return ((yMin + yMax) / 2)
            Case "1/Xmid", "1/Cmid"
                Return 1 / ((xMin + xMax) / 2)
            Case "1/Ymid"
                Return 1 / ((yMin + yMax) / 2)
            Case Else
                Return Double.NaN
        End Select
    End Function

    ''' <summary>
    ''' Get default values based on valueType and the data.
    ''' </summary>
    ''' <param name="scope">Scope of number (PerCurve, PerSet, Dataset, Constant)</param>
    ''' <param name="valueType">Name of algorithm to use (X or Y max/min)</param>
    ''' <param name="allowNeg">True if negative values are allowed</param>
    ''' <returns>An array with one or more numerical starting values.</returns>
    ''' Scope
    '''     Constant: returns one value per visible curve.
    '''     PerSet: returns an array with one value per visible curve.
    '''     PerCurve: returns an array with one value per visible curve.
    ''' Values
    '''     Xmin: In base 10.
    '''     Xmax:
    '''     Xmid: min + (max-min)/2 in base 10.
    '''     Ymin:
    '''     Ymax:
    '''     Ymid: min + (max-min)/2 in base 10.
    '''     1/Xmid: 1/Xmid
    '''     1 / Ymid: 1/Ymid
    '''     any number that can be read as base 10.
    '''     min, max calculated from the visible set.
    ''' If allowNeg is true, numbers left as is. If false, negative numbers are changed to abs.
    Private Function GetStartValueArray(ByVal scope As rmathif.FitArgument.FitArgumentType, ByVal valueType As String, ByVal allowNeg As Boolean) As Double()
        Dim curve As Curve
        Dim i As Integer = 0
        Dim values As Double() = Nothing
        ' get default value for data set or per set
        Select Case scope
            ' A data-set argument gets one start value from the bounds of all base curves. A
            ' negative value becomes its absolute value unless negatives are allowed.
            Case rmathif.FitArgument.FitArgumentType.Global
                values = New Double(0) {}
                values(0) = GetNumericalValue(valueType)
                If values(0) < 0 AndAlso Not allowNeg Then
                    values(0) = Math.Abs(values(0))
                End If
            ' Per-curve and constant arguments get one value per visible base curve, in
            ' VisibleCurves order. This matches the curve counter FitCurves uses as the index into
            ' these arrays.
            Case rmathif.FitArgument.FitArgumentType.Local, rmathif.FitArgument.FitArgumentType.Constant
                ' get default value for data set or per set
                values = New Double(VisibleCurves(True).Count - 1) {}
                i = 0
                For Each c As Curve In VisibleCurves(True)
                    curve = c
                    values(i) = GetNumericalValue(valueType, curve)
                    If values(i) < 0 AndAlso Not allowNeg Then
                        values(i) = Math.Abs(values(i))
                    End If
                    i += 1
                Next
            ' Per-set arguments also get one value per visible curve. Each curve is recorded as
            ' its own set, with the id equal to its position, so three visible curves get ids 0, 1
            ' and 2.
            Case rmathif.FitArgument.FitArgumentType.PerSet
                ' get default value for data set or per set
                values = New Double(VisibleCurves(True).Count - 1) {}
                i = 0
                For Each c As Curve In VisibleCurves(True)
                    curve = c
                    values(i) = GetNumericalValue(valueType, curve)
                    If values(i) < 0 AndAlso Not allowNeg Then
                        values(i) = Math.Abs(values(i))
                    End If
                    AddPersetId(curve.Name, i)
                    i += 1
                Next
        End Select
        Return values
    End Function

    ''' <summary>
    ''' Get maximum value for all visible curves
    ''' </summary>
    ''' <param name="yMax">Maximum value (returned by reference)</param>
    ''' <param name="numberOfCurves">Number of visible curves (returned by reference)</param>
    Private Sub GetCurveSetData(ByRef yMax As Double, ByRef numberOfCurves As Integer)
        ' Only visible base curves are counted. When none is visible, yMax stays at
        ' Double.MinValue and is then reported as 0.
        yMax = Double.MinValue
        numberOfCurves = 0
        For Each c As Curve In Curves(True)
            If c.Visible Then
                If c.YMax > yMax Then
                    yMax = c.YMax
                End If
                numberOfCurves += 1
            End If
        Next
        If yMax = Double.MinValue Then
            yMax = 0
        End If
    End Sub

    ''' <summary>
    ''' Intialize the object
    ''' </summary>
    Private Sub Initalize()
        ' All result and bookkeeping collections are replaced with new, empty ones, and both
        ' display flags are turned off. Fit arguments and model are left alone.
        _fittedReversedKineticCurves = New ArrayList()
        _reversedKineticResults = New Hashtable()
        _concentrationChanges = New Hashtable()
        _hasResults = False
        _perSetHash = New Hashtable()
        _showResiduals = False
        _residualCurves = New ArrayList()
        _showErrors = False
        Return
    End Sub

    ''' <summary>
    ''' Get the Name of the argument used in the GUI. Might not be identical to the argument name in the program.
    ''' </summary>
    ''' <param name="argumentName">Argument name</param>
    ''' <returns>GUI argument name</returns>
    Friend Function GetGUIArgumentName(ByVal argumentName As String) As String
        ' Only the two ratio arguments get a different display name with a slash. Every other
        ' argument name is shown as stored.
        If argumentName.Equals("Bmax1OverBmax2") Then
            Return "Bmax1/Bmax2"
        End If
        If argumentName.Equals("ka1Overka2") Then
            Return "ka1/ka2"
        End If
        Return argumentName
    End Function

    ''' <summary>
    ''' Create summary table. Object names as rows, all fit parameters as columns
    ''' </summary>
    ''' <returns></returns>
    Private Function CreateSummaryDataTable() As DataTable
        ' The summary is a single row. The first column holds the evaluation's display name, and
        ' there is one column per result index of the per-curve lists. With no results the table
        ' is returned empty.
        Dim table As New DataTable(_PRINT_TABLE_NAME)
        Dim de As DictionaryEntry
        Dim resultsList As ArrayList
        Dim cCounts As Integer
        Dim foundGlobal As Boolean = False
        Dim perSetId As Integer
        Dim perSetAdded As New ArrayList()
        Dim columnName As String = Nothing
        If _hasResults Then
            table.Columns.Add(New DataColumn("Evaluation", GetType(String)))
            ' text used for all global results
            Dim globalText As String = DisplayName & "@"
            Dim res As Result
            Dim argCount As Integer = 0
            ' argCount walks the result positions. cCounts is taken from the last curve visited,
            ' so every curve's list is expected to have at least that many results at the same
            ' positions.
            Do
                For Each dataentry As DictionaryEntry In _reversedKineticResults
                    de = dataentry
                    resultsList = CType(de.Value, ArrayList)
                    cCounts = resultsList.Count
                    ' The result at the same index is read from each curve in turn. Its column is
                    ' added once per index, when the first curve is visited, with the name and
                    ' unit of that first curve's result.
                    res = CType(resultsList(argCount), Result)
                    If foundGlobal = False Then
                        If res.HasUnit Then
                            columnName = String.Format("{0} ({1})", GetGUIArgumentName(res.Name), res.Unit)
                        Else
                            columnName = GetGUIArgumentName(res.Name)
                        End If
                        table.Columns.Add(New DataColumn(columnName, GetType(String)))
                        foundGlobal = True
                    End If

                    ' A global result is shared by all curves, so its value is written once and
                    ' the inner loop stops. Local and constant results add every curve's value,
                    ' and per-set results add one value per set.
                    Select Case res.ResultScope
                        Case Result.Scope.Global
                            If UseScientificNotation(res.Name) Then
                                globalText = globalText & res.Value.ToString([Global]._preferences.NumberFormatScientific)
                            Else
                                globalText = globalText & res.Value.ToString([Global]._preferences.NumberFormat)
                            End If
                            Exit For 'break out of case and the for each loop.
                        Case Result.Scope.Local
                            If UseScientificNotation(res.Name) Then
                                globalText = globalText & res.Value.ToString([Global]._preferences.NumberFormatScientific) & "; "
                            Else
                                globalText = globalText & res.Value.ToString([Global]._preferences.NumberFormat) & "; "
                            End If
                        Case Result.Scope.Constant
                            If UseScientificNotation(res.Name) Then
                                globalText = globalText & res.Value.ToString([Global]._preferences.NumberFormatScientific) & "; "
                            Else
                                globalText = globalText & res.Value.ToString([Global]._preferences.NumberFormat) & "; "
                            End If
                        Case Result.Scope.PerSet
                            ' The set id comes from the curve name without FITTED_SUFFIX. The key
                            ' combines the column name and the set id, so each set's value appears
                            ' once per column even when several curves share the set.
                            perSetId = CInt(_perSetHash(CStr(de.Key).Replace(FITTED_SUFFIX, "")))
                            If perSetAdded.IndexOf(columnName & perSetId.ToString()) < 0 Then
                                If UseScientificNotation(res.Name) Then
                                    globalText = globalText & res.Value.ToString([Global]._preferences.NumberFormatScientific) & "; "
                                Else
                                    globalText = globalText & res.Value.ToString([Global]._preferences.NumberFormat) & "; "
                                End If
                                perSetAdded.Add(columnName & perSetId.ToString())
                            End If
                    End Select
                Next
                ' remove the last "; " if it exists.
                If globalText.LastIndexOf("; ") = globalText.Length - 2 Then
                    globalText = globalText.Substring(0, globalText.Length - 2)
                End If
                globalText = globalText & "@"
                foundGlobal = False
                argCount += 1
            Loop While argCount < cCounts

            ' remove last row separator
            table.Rows.Add(globalText.Substring(0, globalText.Length - 1).Split(New Char() {"@"c}))
        End If
        Return table
    End Function

    ''' <summary>
    ''' Create a string with all information in RTF table format.
    ''' </summary>
    ''' <returns>String with data in RTF table format</returns>
    Private Function GetRTFResultTables() As String
        ' The RTF text is built from the same per-curve result table that the STAMPA values use.
        Dim resultTable As DataTable = CreateResultDataTable()
        Return PrintTools.BuildTableRTF(resultTable, True, False)
    End Function

    ''' <summary>
    ''' Create arraylist with STAMPA tables that fit on a line on an A4
    ''' </summary>
    ''' <returns>ArrayList with all tables</returns>
    Private Function GetStampaResultTables() As ArrayList
        Dim tables As New ArrayList()
        Dim tableNumber As Integer = 0
        Dim dt As DataTable = CreateResultDataTable()
        Dim widths As Integer() = PrintTools.CalculatePrintColumnWidths(dt)
        Dim currentStartColumn As Integer = 1
        Dim accCols As Integer = 0
        Dim i As Integer
        ' Columns are added to the current table until the curve column width plus the accumulated
        ' widths plus the next width exceeds 727. With widths {100, 200, 200, 200, 200}, columns
        ' 1–3 make the first table and column 4 the second. After the loop i equals the column
        ' count, so i - 1 is the last column.
        For i = 1 To dt.Columns.Count - 1
            If widths(0) + accCols + widths(i) > 727 Then
                ' table will not fit with forth column, create table and start over
                tables.Add(CreateStampaResultTable(tableNumber, dt, widths, currentStartColumn, i - 1))
                tableNumber += 1
                currentStartColumn = i
                accCols = 0
            End If
            accCols = accCols + widths(i)
        Next
        ' Last table: current column to end.
        tables.Add(CreateStampaResultTable(tableNumber, dt, widths, currentStartColumn, i - 1))
        Return tables
    End Function

    ''' <summary>
    ''' Create a table with STAMPA format
    ''' </summary>
    ''' <param name="tableNumber">Number in name for table</param>
    ''' <param name="dt">DataTable to convert</param>
    ''' <param name="widths">Width of each column</param>
    ''' <param name="startCol">First column to print</param>
    ''' <param name="endCol">Last column to print</param>
    ''' <returns></returns>
    Private Function CreateStampaResultTable(ByVal tableNumber As Integer, ByVal dt As DataTable, ByVal widths As Integer(), ByVal startCol As Integer, ByVal endCol As Integer) As XmlElement
        ' The first print column is always the curve name, left aligned, with the width of
        ' DataTable column 0. The array is resized below once the range of result columns is
        ' known.
        Dim columns As PrintTools.TableColumn() = New PrintTools.TableColumn(1) {}
        columns(0).name = _PRINT_COLUMN_CURVE_NAME
        columns(0).label = EXPORT_CURVE_NAME
        columns(0).width = widths(0)
        columns(0).align = "Left"
        ' The start and end columns are DataTable indices, where 0 is the curve name. Subtracting
        ' one turns them into indices of the per-curve result lists, and widths(i + 1) maps back
        ' for the width.
        startCol -= 1
        endCol -= 1

        Dim label As String
        Dim j As Integer = 1
        ' Labels come from the first curve's result list only, and Exit For ends after it. Every
        ' curve's results are expected to share the same names and order.
        For Each resultsList As ArrayList In _reversedKineticResults.Values
            ' Get scope info
            ReDim Preserve columns(endCol - startCol + 1)
            For i As Integer = startCol To endCol
                Dim r As Result = CType(resultsList(i), Result)
                If r.HasUnit Then
                    label = String.Format("{0} ({1})", GetGUIArgumentName(r.Name), r.Unit)
                Else
                    label = GetGUIArgumentName(r.Name)
                End If
                columns(j).name = label
                columns(j).label = label
                columns(j).width = widths(i + 1)
                columns(j).align = "Right"
                j += 1
            Next
            Exit For ' needs only one pass.
        Next
        ' Create table
        Return PrintTools.CreateStampaTable(_PRINT_TABLE_NAME & tableNumber, 50, 550, 727, 25, _PRINT_TABLE_NAME, "", columns, Color.Black)
    End Function

    ''' <summary>
    ''' Puts the result table in an ArrayList for STAMPA printing.
    ''' </summary>
    ''' <returns>ArrayList with results values in each table</returns>
    Private Function GetStampaResultValues() As ArrayList
        Dim valueTables As New ArrayList()
        Dim resultsTable As DataTable = CreateResultDataTable()
        valueTables.Add(resultsTable)
        Return valueTables
    End Function

    ''' <summary>
    ''' Creates a DataTable with the results for each curve.
    ''' </summary>
    ''' <returns>Table with curve and result data</returns>
    Private Function CreateResultDataTable() As DataTable
        ' Rows follow the order of the results Hashtable. The first column is the curve key, and
        ' the other columns are labelled from the first curve's results. Each row is added when
        ' its curve is complete.
        Dim table As New DataTable(_PRINT_TABLE_NAME)
        Dim de As DictionaryEntry
        Dim firsttime As Boolean = True
        Dim label As String
        Dim res As Result
        Dim resultsList As ArrayList
        Dim resultsValue As String
        Dim rowValues As New ArrayList()
        table.Columns.Add(New DataColumn(_PRINT_COLUMN_CURVE_NAME))
        For Each dataentry As DictionaryEntry In _reversedKineticResults
            de = dataentry
            rowValues = New ArrayList()
            rowValues.Add(CStr(de.Key))
            resultsList = CType(de.Value, ArrayList)
            For Each o As Object In resultsList
                res = CType(o, Result)
                If firsttime Then
                    If res.HasUnit Then
                        label = String.Format("{0} ({1})", GetGUIArgumentName(res.Name), res.Unit)
                    Else
                        label = GetGUIArgumentName(res.Name)
                    End If
                    table.Columns.Add(New DataColumn(label))
                End If
                If UseScientificNotation(res.Name) Then
                    resultsValue = res.Value.ToString([Global]._preferences.NumberFormatScientific)
                    ' When errors are shown and a result has one, the value gets a "(±error)"
                    ' suffix. The error is formatted in scientific notation even when the value
                    ' itself uses the plain format.
                    If _showErrors AndAlso res.HasErrorMeasure Then
                        resultsValue = String.Format("{0} (±{1})", resultsValue, res.ErrorMeasure.ToString([Global]._preferences.NumberFormatScientific))
                    End If
                    rowValues.Add(New DataColumn(resultsValue))
                Else
                    resultsValue = res.Value.ToString([Global]._preferences.NumberFormat)
                    If _showErrors AndAlso res.HasErrorMeasure Then
                        resultsValue = String.Format("{0} (±{1})", resultsValue, res.ErrorMeasure.ToString([Global]._preferences.NumberFormatScientific))
                    End If
                    rowValues.Add(New DataColumn(resultsValue))
                End If
            Next
            firsttime = False
            table.Rows.Add(rowValues.ToArray())
        Next
        Return table
    End Function

    ''' <summary>
    ''' Calculate residuals
    ''' </summary>
    Private Sub CalculateResiduals()
        ' For every visible base curve that has a fitted partner named with FITTED_SUFFIX, the
        ' fitted curve is subtracted to form a residual curve in the same color. Residuals are
        ' added to the existing list, and ClearFittedResults empties it.
        Dim curve As Curve
        Dim fittedCurve As Curve
        Dim residuals As Curve
        For Each c As Curve In Curves(True)
            curve = c
            If curve.Visible Then
                fittedCurve = GetCurve(curve.Name & FITTED_SUFFIX)
                If fittedCurve IsNot Nothing Then
                    residuals = curve.Subtract(curve.Name & " residual", fittedCurve)
                    residuals.Description = curve.Name & " fit residual"
                    residuals.ZedGraphColor = curve.ZedGraphColor
                    _residualCurves.Add(residuals)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Event handler for RMath.Aborted event.
    ''' </summary>
    Private Sub _fitter_Aborted(ByVal msg As String) Handles _fitter.Aborted
        Try
            ' Clearing _doingFit ends the polling loop in FitCurves. With _fitResults False, no
            ' curves or argument results are stored for the aborted curve.
            _doingFit = False
            _fitResults = False
        Catch e As System.Exception

            [Global].OnException(e)
        End Try
    End Sub

    ''' <summary>
    ''' Event handler for RMath.Finished event.
    ''' </summary>
    Private Sub _fitter_Finished(ByVal converged As Boolean, ByVal results As String) Handles _fitter.Finished
        ' Both flags are set whether or not the fit converged, so FitCurves stores the results of
        ' a non-converged fit as well.
        _doingFit = False
        _fitResults = True
    End Sub

    ''' <summary>
    ''' Event handler for RMath.Progress event.
    ''' </summary>
    Private Sub _fitter_Progress(ByVal iteration As Integer, ByVal chi2 As Double, ByVal progress As String) Handles _fitter.Progress
        ' Only the text before the first "|" of the progress string is shown, through the progress
        ' form's thread-safe method.
        _progressForm.ProgressOperationThreadSafe(progress.Split(New Char() {"|"c})(0))
    End Sub

    ''' <summary>
    ''' Event Handler for when user clicks on Abort/Stop button.
    ''' </summary>
    Private Sub _progressForm_Abort() Handles _progressForm.Abort
        Try
            ' Stopping works in two steps. While the button reads "Stop", the fitter is asked to
            ' stop after the current iteration and the button is relabelled "Abort". A later click
            ' asks for confirmation, then aborts. Either path ends the wait through the fitter's
            ' Finished or Aborted event.
            If _progressForm.ProgressAbortButtonText = "Stop" Then
                _fitter.FitStop()
                _progressForm.ProgressOperation = "Waiting for the current iteration to finish..."
                _progressForm.ProgressAbortButtonText = "Abort"
            Else
                If MsgBox("The fit will be aborted and no result obtained." & vbLf & "Do you want to abort the fit?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "TraceDrawer") = MsgBoxResult.Yes Then
                    _fitter.FitAbort()
                    _progressForm.ProgressOperation = "Aborting the fit process..."
                End If
            End If
        Catch e As System.Exception

            [Global].OnException(e)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Reversed kinetics model
    ''' </summary>
    Friend Enum ReversedKineticFitModel As Integer
        ''' <summary>
        ''' SaveToolXML stores the member names, and LoadXML and EvaluationType read them back, so
        ''' renaming a member stops older files from loading. The numeric values are not written by
        ''' the shown code.
        ''' </summary>
        ReversedKineticsOneToOne = 0
        ReversedKineticsOneToOneFlexT = 1
        ReversedKineticsOneToTwo = 2
        ReversedKineticsOneToTwoFlexT = 3

    End Enum

#End Region
End Class
