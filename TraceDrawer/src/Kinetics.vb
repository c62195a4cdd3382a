Imports System.Xml
Imports System.Configuration
Imports System.Threading
Imports rmathif

<Serializable()> Partial Public Class Kinetics : Inherits Overlay : Implements IEvaluationTool

#Region " Enumerations "
    ''' <summary>
    ''' Selects the whole evaluation path. FitModel and GetDefaultFitValues pick default arguments
    ''' from it, FitCurves maps it to the fitter's target function, and UpdateResultsWithKD chooses
    ''' how KD values are derived from it. The member name is written as text into the saved XML and
    ''' parsed back with Enum.Parse, so renaming or removing a member makes files that were already
    ''' saved fail to load.
    ''' </summary>
    Friend Enum KineticFitModel
        OneToOne                   ' one to one interaction
        OneToOneDiffusionCorrected ' one to one interaction with correction for diffusion 
        OneToOneDepletionCorrected ' one to one interaction with correction for native analyte depletion 
        OneToOneTwoState
        OneToTwo
        BivalentInteraction
        DissociationRate
    End Enum
#End Region

#Region " Private members "
    ''' <summary>
    ''' Written as the Version attribute on save. LoadXML compares the attribute it reads back with
    ''' "1" and only then rescales concentration change time points, so any other value, including
    ''' this one, leaves the loaded time points untouched.
    ''' </summary>
    Private Const _FILE_VERSION As String = "2"

#Region " XML "
    ''' <summary>
    ''' These names are the element and attribute names of the saved evaluation. SaveToolXML and
    ''' LoadXML must use the same text, and changing one makes files written earlier unreadable. The
    ''' spelling "AllowNagative" is the text stored in files and has to be kept as it stands.
    ''' </summary>
    Private Const _XML_KINETICS As String = "Kinetics"

    Private Const _XML_FIT_MODEL As String = "Model"
    Private Const _XML_FIT_CALCULATED As String = "Calculated"
    Private Const _XML_SHOW_ERRORS As String = "ShowErrors"
    Private Const _XML_FITTED_CURVES As String = "FittedCurves"
    Private Const _XML_CONCENTRATIONS As String = "Concentrations"
    Private Const _XML_FIT_ARGUMENTS As String = "FitArguments"
    Private Const _XML_CALCULATED_VALUES As String = "CalculatedValues"
    Private Const _XML_CALCULATED_CURVE_NAME As String = "CurveName"
    Private Const _XML_ARGUMENT As String = "Argument"
    Private Const _XML_ARGUMENT_NAME As String = "Name"
    Private Const _XML_ARGUMENT_TYPE As String = "Type"
    Private Const _XML_ARGUMENT_ALLOW_NEGATIVE As String = "AllowNagative"
    Private Const _XML_ARGUMENT_SCALE As String = "Scale"
    Private Const _XML_ARGUMENT_VALUE As String = "Value"
    Private Const _XML_ARGUMENT_PER_SET_ID As String = "PerSetId"
#End Region

    ''' <summary>
    ''' Table and column names for the printed result tables. The table name also prefixes each
    ''' Stampa table, so CreateStampaResultTable produces "result0", "result1" and so on, one per
    ''' page-wide slice of columns.
    ''' </summary>
    Private Const _PRINT_TABLE_NAME As String = "result"
    Private Const _PRINT_COLUMN_CURVE_NAME As String = "curve"
    Private Const _PRINT_COLUMN_RESULT_NAME As String = "result"
    Private Const _PRINT_COLUMN_ERROR_NAME As String = "error"

    ''' <summary>
    ''' A fitted curve is named as its source curve name plus this suffix, so "Curve A" becomes
    ''' "Curve A fitted". CalculateResiduals appends it to find the fit of a base curve. FitCurves
    ''' and CreateSummaryDataTable strip it with Replace to get back the key used in the per-set
    ''' table.
    ''' </summary>
    Friend Const FITTED_SUFFIX As String = " fitted"
    Friend Const CLASS_NAME As String = "Kinetics"

    ''' <summary>
    ''' Prefix of the undo label that SetAsFinalized records; the display name of the evaluation is
    ''' appended to it.
    ''' </summary>
    Private Const _UNDO_FINALIZED_ITEM As String = "Finalized "

    ''' <summary>
    ''' Name of the application configuration section read in the constructor. When the section is
    ''' absent, the configuration table stays Nothing and GetConfigParameters reports that no
    ''' defaults exist.
    ''' </summary>
    Private Const _CONFIG_SECTION As String = "kineticsSection"

    ''' <summary>
    ''' Set only by the TabPage property, so FitCurves and SetAsFinalized, which both call into it,
    ''' need TabPage to have been read first. Being NonSerialized, it is Nothing again after binary
    ''' deserialization.
    ''' </summary>
    <NonSerialized()> Private _kineticsMainGUI As IMainGUI
    <NonSerialized()> Private _kineticsForm As KineticsTabPageForm

    '         the kinetic model to use
    Private _kineticModel As KineticFitModel
    '         The fit model argument
    Private _arguments As FitArgument()
    '         The per set hash
    Private _perSetHash As Hashtable
    '         the fitted curves
    Private _fittedKineticCurves As ArrayList
    '         Calculated kinetic results per curve
    Private _kineticResults As Hashtable
    '         True if the curves have been fitted
    Private _hasResults As Boolean
    '         Flags if the kinteic is finalized or not
    Private _finalized As Boolean
    '         Concentration changes
    '         The key is the curve name and the value is
    '         an Arraylist containing ConcentrationChange objects
    Private _concentrationChanges As New Hashtable

    'private members used by the one to two and bivalent interaction model
    Private _inFitStep As Boolean

    'which curves to show, fitted or residual
    Private _showResiduals As Boolean
    ''' <summary>
    ''' Built by CalculateResiduals, one curve for each visible base curve that has a fitted
    ''' counterpart, and only ever appended to. ClearFittedResults replaces it with an empty list,
    ''' and the ShowResiduals setter recalculates it only while it is empty.
    ''' </summary>
    Private _residualCurves As ArrayList

    '   True if the errors should be shown in the tables
    <NonSerialized()> Private _showErrors As Boolean

    '         applications config section
    <NonSerialized()> Private _configuration As Hashtable

#Region " Fitter variables "
    ''' <summary>
    ''' Replaced with a new instance every time CreateFitCurves runs. The instance that FitCurves
    ''' prepares and starts is therefore the one made by its own CreateFitCurves call just before.
    ''' WithEvents binds the Aborted, Finished and Progress handlers below to each new instance.
    ''' </summary>
    <NonSerialized()> Private WithEvents _fitter As RMath
    ''' <summary>
    ''' Polled by the wait loop in FitCurves. It is set True just before FitStart and cleared by
    ''' either the Finished or the Aborted handler, and that clearing is what ends the wait.
    ''' </summary>
    <NonSerialized()> Private _doingFit As Boolean
    ''' <summary>
    ''' Set True by the Finished handler whether or not the fit converged, and False by the Aborted
    ''' handler. FitCurves builds fitted curves and results only when it is True.
    ''' </summary>
    <NonSerialized()> Private _fitResults As Boolean
    ''' <summary>
    ''' Held WithEvents so that the Abort button of the form handed to FitCurves reaches
    ''' _progressForm_Abort. The Progress handler also writes fitter status text to this same form.
    ''' </summary>
    <NonSerialized()> Private WithEvents _progressForm As ProgressForm
#End Region

#End Region


#Region " Constructor "
    ''' <summary>
    ''' Reads the configuration section once for each instance, and then Initalize gives every
    ''' collection an empty starting value. The fit arguments stay Nothing until Update or the
    ''' FitModel setter assigns a default set.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me._configuration = CType(ConfigurationManager.GetSection(_CONFIG_SECTION), Hashtable)

        Me.Initalize()
    End Sub
    ''' <summary>
    ''' Resets the curve and result collections to an empty, unfitted state. It leaves the model,
    ''' the fit arguments and the finalized flag unchanged.
    ''' </summary>
    Private Sub Initalize()
        Me._fittedKineticCurves = New ArrayList
        Me._kineticResults = New Hashtable
        Me._concentrationChanges = New Hashtable
        Me._hasResults = False
        Me._perSetHash = New Hashtable
        Me._showResiduals = False
        Me._residualCurves = New ArrayList
        Me._showErrors = False
    End Sub
#End Region

#Region " Public Properties "
    Public ReadOnly Property AllowCurveRemove() As Boolean Implements IEvaluationTool.AllowCurveRemove
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property PrintImageXML() As System.Xml.XmlElement Implements IEvaluationTool.PrintImageXML
        Get
            Return Nothing
        End Get
    End Property
    Public Function PrintImage(ByRef imageName As String) As System.Drawing.Bitmap Implements IEvaluationTool.PrintImage
        imageName = Nothing
        Return Nothing
    End Function

    Public ReadOnly Property ShowInGUI() As Boolean Implements IEvaluationTool.ShowInGUI
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property Finalized() As Boolean Implements IEvaluationTool.Finalized
        Get
            Return Me._finalized
        End Get
    End Property
    ''' <summary>
    ''' The model name returned here is the same text that SaveToolXML writes as the Model
    ''' attribute.
    ''' </summary>
    Public ReadOnly Property EvaluationType() As String Implements IEvaluationTool.EvaluationType
        Get
            Return Me._kineticModel.ToString()
        End Get
    End Property

    Public ReadOnly Property ClassName() As String Implements IEvaluationTool.ClassName
        Get
            Return "Kinetics"
        End Get
    End Property

    Public ReadOnly Property CompanyLicenseCode() As String Implements IEvaluationTool.CompanyLicenseCode
        Get
            Return "LTV"
        End Get
    End Property

    Public ReadOnly Property DisableGeneralTabs() As Integer() Implements IEvaluationTool.DisableGeneralTabs
        Get
            Return New Integer() {1, 2, 3}
        End Get
    End Property
    Public ReadOnly Property HasResults() As Boolean Implements IEvaluationTool.HasResults
        Get
            Return Me._hasResults
        End Get
    End Property

    ''' <summary>
    ''' The id becomes the file name held by the base overlay. The display name later labels the
    ''' undo entry in SetAsFinalized and starts the summary row in CreateSummaryDataTable.
    ''' </summary>
    Public Sub Initiate(ByVal id As String, ByVal displayName As String) Implements IEvaluationTool.Initiate
        Me._fileName = id
        Me._displayName = displayName
    End Sub

    Public ReadOnly Property Name() As String Implements IEvaluationTool.Name
        Get
            Return "Kinetics evaluation"
        End Get
    End Property
    ''' <summary>
    ''' Each of these three properties rebuilds its tables from the current results on every read,
    ''' so they reflect the latest fit and the current ShowErrors setting.
    ''' </summary>
    Public ReadOnly Property PrintTablesRTF() As String Implements IEvaluationTool.PrintTablesRTF
        Get
            Return Me.GetRTFResultTables
        End Get
    End Property
    Public ReadOnly Property PrintTablesStampaXML() As System.Collections.ArrayList Implements IEvaluationTool.PrintTablesStampaXML
        Get
            Return Me.GetStampaResultTables
        End Get
    End Property
    Public ReadOnly Property PrintTablesValuesStampa() As System.Collections.ArrayList Implements IEvaluationTool.PrintTablesValuesStampa
        Get
            Return Me.GetStampaResultValues
        End Get
    End Property

    Public ReadOnly Property RunID() As String Implements IEvaluationTool.RunID
        Get
            Return Me.ID
        End Get
    End Property
    ''' <summary>
    ''' Writes an Evaluation element under parentNode. Its Kinetics child holds the model, the
    ''' flags, the fit arguments, the per-set ids and the concentration changes, plus the fitted
    ''' curves and result values only when results exist. A BaseOverlay child then holds the overlay
    ''' data. All numbers are written with the invariant culture, so LoadXML parses them the same
    ''' way on any locale. Any failure is rethrown to the caller unchanged.
    ''' </summary>
    Public Sub SaveToolXML(ByVal parentNode As System.Xml.XmlNode, ByVal progressForm As ProgressForm) Implements IEvaluationTool.SaveToolXML

        Dim builder As New System.Text.StringBuilder
        Dim evaluation As System.Xml.XmlElement
        Dim ex As Exception

        Try
            ' Create main tool element
            '  -with general tool informaiton
            evaluation = parentNode.OwnerDocument.CreateElement("Evaluation")
            parentNode.AppendChild(evaluation)

            evaluation.SetAttribute("ClassName", Me.ClassName)
            evaluation.SetAttribute("Assembly", System.Reflection.Assembly.GetAssembly(GetType(Kinetics)).FullName)
            evaluation.SetAttribute("Version", _FILE_VERSION)

            ' Save the kinetic information 
            '  -Concentration changes
            '  -Fitted curves
            Dim kinetic As System.Xml.XmlElement = parentNode.OwnerDocument.CreateElement(_XML_KINETICS)
            evaluation.AppendChild(kinetic)

            kinetic.SetAttribute(Kinetics._XML_FIT_MODEL, Me._kineticModel.ToString)
            kinetic.SetAttribute(Kinetics._XML_FIT_CALCULATED, Me._hasResults.ToString)
            kinetic.SetAttribute("Finalized", Me._finalized.ToString)
            kinetic.SetAttribute(_XML_SHOW_ERRORS, Me._showErrors.ToString)
            ' fit arguments
            Dim arguments As System.Xml.XmlElement = parentNode.OwnerDocument.CreateElement(_XML_FIT_ARGUMENTS)
            kinetic.AppendChild(arguments)

            ' Each argument's values become its text as tab-separated invariant numbers, so the
            ' values 100000 and 250000 are written as "100000<tab>250000". Trim drops the trailing
            ' tab, so the split in LoadXML yields exactly one entry per value. The argument array
            ' is set by Update once curves exist; an item without curves has none and writes no
            ' Argument element. Units and error measures are not written here.
            If Me._arguments IsNot Nothing Then
                For Each argument As FitArgument In Me._arguments
                    Dim argumentElement As System.Xml.XmlElement = parentNode.OwnerDocument.CreateElement(_XML_ARGUMENT)
                    arguments.AppendChild(argumentElement)
                    argumentElement.SetAttribute(_XML_ARGUMENT_NAME, argument.name)
                    argumentElement.SetAttribute(_XML_ARGUMENT_TYPE, argument.argumentType.ToString)
                    argumentElement.SetAttribute(_XML_ARGUMENT_ALLOW_NEGATIVE, argument.allowNegative.ToString)
                    argumentElement.SetAttribute(_XML_ARGUMENT_SCALE, argument.scale.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))

                    builder = New System.Text.StringBuilder
                    For i As Integer = 0 To argument.fitVariable.Length - 1
                        builder.Append(argument.fitVariable(i).ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
                        builder.Append(CType(ControlChars.Tab, Char))
                    Next
                    argumentElement.InnerText = builder.ToString.Trim
                Next
            End If

            'save the per set values
            Dim perSetElement As System.Xml.XmlElement = parentNode.OwnerDocument.CreateElement(_XML_ARGUMENT_PER_SET_ID)
            arguments.AppendChild(perSetElement)

            builder = New System.Text.StringBuilder
            For Each entry As DictionaryEntry In Me._perSetHash
                builder.Append(entry.Key.ToString)
                builder.Append(CType(ControlChars.Tab, Char))
                builder.Append(entry.Value.ToString)
                builder.Append(CType(ControlChars.Lf, Char))
            Next
            perSetElement.InnerText = builder.ToString.Trim

            ' concentration changes
            Dim concentrationElement As System.Xml.XmlElement
            Dim curveName As String
            Dim changeList As ArrayList
            Dim change As ConcentrationChange
            ' Writes one Concentrations element per curve, keyed by the curve name attribute, with
            ' one "time<tab>concentration" line per change. Time points are written as stored,
            ' already multiplied by the x-axis scale value in ConcentrationChangeAdd, so loading
            ' needs no conversion except for version "1" files.
            For Each entry As DictionaryEntry In Me._concentrationChanges
                curveName = CStr(entry.Key)
                changeList = CType(entry.Value, ArrayList)

                concentrationElement = parentNode.OwnerDocument.CreateElement(_XML_CONCENTRATIONS)
                kinetic.AppendChild(concentrationElement)
                concentrationElement.SetAttribute(EXPORT_CURVE, curveName)

                builder = New System.Text.StringBuilder
                For Each change In changeList
                    builder.Append(change.TimePoint.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
                    builder.Append(CType(ControlChars.Tab, Char))
                    builder.Append(change.Concentration.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
                    builder.Append(CType(ControlChars.Lf, Char))
                Next
                concentrationElement.InnerText = builder.ToString.Trim
            Next

            ' Calculated values
            If Me._hasResults Then

                ' Fitted curves
                Dim fittedCurve As Curve
                Dim fittedElement As System.Xml.XmlElement = parentNode.OwnerDocument.CreateElement(_XML_FITTED_CURVES)
                kinetic.AppendChild(fittedElement)

                ' Each fitted curve writes itself into the FittedCurves element. LoadXML later
                ' reads them back by the curve element name and rebuilds them through the Curve
                ' constructor that takes an XML element.
                For Each fittedCurve In Me._fittedKineticCurves
                    fittedCurve.SaveXML(fittedElement)
                Next fittedCurve

                'kinetic results
                Dim kineticResultArray As ArrayList
                Dim kineticResult As Result
                Dim resultsElement As System.Xml.XmlElement
                builder = New System.Text.StringBuilder
                ' Writes one CalculatedValues element per fitted curve name, with that curve's
                ' results concatenated in list order. KD entries and the trailing Chi2 therefore
                ' come back at the same positions, which the summary and print tables index by.
                For Each entry As DictionaryEntry In Me._kineticResults
                    kineticResultArray = CType(entry.Value, ArrayList)

                    resultsElement = parentNode.OwnerDocument.CreateElement(_XML_CALCULATED_VALUES)
                    kinetic.AppendChild(resultsElement)
                    resultsElement.SetAttribute(_XML_CALCULATED_CURVE_NAME, entry.Key.ToString)


                    builder = New System.Text.StringBuilder
                    For Each kineticResult In kineticResultArray
                        builder.Append(kineticResult.GetSaveString)
                    Next
                    resultsElement.InnerText = builder.ToString.Trim
                Next
            End If

            ' save the baseclass
            Dim baseElement As System.Xml.XmlElement = parentNode.OwnerDocument.CreateElement("BaseOverlay")
            evaluation.AppendChild(baseElement)
            ' The overlay base data is written last, into its own element, and LoadXML reads it
            ' back by looking up the Overlay element.
            Me.SaveXML(baseElement, progressForm)

            'set the isDirty flag since how the file is written has changed
            ' it is only written if isDirty = true
            Me._isDirty = False
        Catch ex
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds state in a fixed order: model and flags, fit arguments, per-set ids, concentration
    ''' changes, the optional results, and finally the overlay base. A missing Finalized or
    ''' ShowErrors attribute defaults to False, so files without them still load. A missing Model,
    ''' Calculated or argument attribute throws instead. Every exception is rethrown to the caller.
    ''' </summary>
    Public Sub LoadXML(ByVal evaluationNode As System.Xml.XmlElement, ByVal progressForm As ProgressForm) Implements IEvaluationTool.LoadXML
        Dim ex As Exception

        Dim arguments As System.Xml.XmlNodeList
        Dim argumentNode As System.Xml.XmlNode
        Dim argument As FitArgument
        Dim changeTimeStrings() As String
        Dim change As ConcentrationChange
        Dim changeList As ArrayList

        Try
            ' Get the version
            Dim version As String = evaluationNode.GetAttribute("Version")

            ' get the Kinetic node
            Dim kinetic As System.Xml.XmlNode = evaluationNode.SelectSingleNode(_XML_KINETICS)

            ' Get the model to use
            Me._kineticModel = CType([Enum].Parse(GetType(KineticFitModel), kinetic.Attributes(Kinetics._XML_FIT_MODEL).Value), KineticFitModel)
            'get the HasResult boolean
            Me._hasResults = Boolean.Parse(kinetic.Attributes(Kinetics._XML_FIT_CALCULATED).Value)
            'get the Finalized boolean
            If Not kinetic.Attributes("Finalized") Is Nothing Then
                Me._finalized = Boolean.Parse(kinetic.Attributes("Finalized").Value)
            Else
                Me._finalized = False
            End If
            'get show errors
            If Not kinetic.Attributes(_XML_SHOW_ERRORS) Is Nothing Then
                Me._showErrors = Boolean.Parse(kinetic.Attributes(_XML_SHOW_ERRORS).Value)
            Else
                Me._showErrors = False
            End If

            ' get all arguments
            Dim strings() As String
            Dim argumentsNode As System.Xml.XmlNode = kinetic.SelectSingleNode(_XML_FIT_ARGUMENTS)
            Dim index As Integer
            ' The array is sized from the number of Argument elements before it is filled, so
            ' index j always matches the j-th Argument element. The PerSetId sibling is not
            ' selected by this name, so it takes no slot.
            Me._arguments = New FitArgument(argumentsNode.SelectNodes(_XML_ARGUMENT).Count - 1) {}
            arguments = argumentsNode.SelectNodes(_XML_ARGUMENT)
            For j As Integer = 0 To arguments.Count - 1
                argumentNode = arguments.Item(j)
                ' create a new FitArgument
                argument = New FitArgument
                ' Load the FitArgument
                'name
                argument.name = argumentNode.Attributes(_XML_ARGUMENT_NAME).Value
                'Type of argument
                argument.argumentType = CType([Enum].Parse(GetType(FitArgument.FitArgumentType), argumentNode.Attributes(_XML_ARGUMENT_TYPE).Value), FitArgument.FitArgumentType)
                'allow negative boolean
                argument.allowNegative = Boolean.Parse(argumentNode.Attributes(_XML_ARGUMENT_ALLOW_NEGATIVE).Value)
                'scale
                argument.scale = Double.Parse(argumentNode.Attributes(_XML_ARGUMENT_SCALE).Value, Globalization.NumberStyles.Float, System.Globalization.NumberFormatInfo.InvariantInfo)
                'vaule(s)
                strings = argumentNode.InnerText.Split(CType(ControlChars.Tab, Char))
                ' An argument with empty text splits into one empty string, and Double.Parse
                ' rejects that string. Every saved argument must therefore carry at least one
                ' value.
                argument.fitVariable = New Double(strings.Length - 1) {}
                For index = 0 To strings.Length - 1
                    argument.fitVariable(index) = Double.Parse(strings(index), Globalization.NumberStyles.Float, System.Globalization.NumberFormatInfo.InvariantInfo)
                Next
                'add to the array
                Me._arguments(j) = argument
            Next

            ' Get the per set value
            Me._perSetHash = New Hashtable
            ' The PerSetId element has to exist, because its text is read without a check. Lines
            ' that do not split into exactly two tab fields are skipped, such as the single empty
            ' line of an empty table. The id is converted with CInt.
            argumentNode = argumentsNode.SelectSingleNode(_XML_ARGUMENT_PER_SET_ID)
            strings = argumentNode.InnerText.Split(CType(ControlChars.Lf, Char))
            For Each line As String In strings
                ' reset strings
                strings = line.Split(CType(ControlChars.Tab, Char))
                If strings.Length = 2 Then
                    Me._perSetHash.Add(strings(0), CInt(strings(1)))
                End If
            Next

            ' Get the binding
            Me._concentrationChanges = New Hashtable
            For Each concentrationElement As System.Xml.XmlElement In kinetic.SelectNodes(_XML_CONCENTRATIONS)

                'create a new stope and add it
                changeList = New ArrayList
                'get the information
                changeTimeStrings = concentrationElement.InnerText.Split(CType(ControlChars.Lf, Char))
                ' Each Lf-separated line is split on tab, and only lines with exactly two fields
                ' become changes, so an empty element gives an empty list. The list is sorted
                ' afterwards because ConcentrationChangeUpdate and ConcentrationChangeRemove
                ' locate entries with BinarySearch.
                For Each timeString As String In changeTimeStrings
                    changeTimeStrings = timeString.Split(CType(ControlChars.Tab, Char))

                    If changeTimeStrings.Length = 2 Then
                        'create a new stope and add it
                        change = New ConcentrationChange( _
                            Double.Parse(changeTimeStrings(0), Globalization.NumberStyles.Float, System.Globalization.NumberFormatInfo.InvariantInfo), _
                            Double.Parse(changeTimeStrings(1), Globalization.NumberStyles.Float, System.Globalization.NumberFormatInfo.InvariantInfo))
                        changeList.Add(change)
                    End If
                Next timeString

                ' sort stopeArray
                changeList.Sort()
                ' A second Concentrations element with the same curve name makes Hashtable.Add
                ' throw, because it rejects duplicate keys.
                Me._concentrationChanges.Add(concentrationElement.Attributes(EXPORT_CURVE).Value, changeList)
            Next concentrationElement

            ' Fitted curves and result lists are read only when the Calculated attribute was True,
            ' which matches what SaveToolXML writes. Otherwise the collections keep whatever they
            ' held before the load.
            If Me._hasResults Then
                Me._fittedKineticCurves = New ArrayList
                ' create a fitted curve
                Dim fittedCurveElement As System.Xml.XmlElement
                Dim fittedCurve As Curve
                Dim fittedCurves As System.Xml.XmlNodeList = kinetic.SelectSingleNode(_XML_FITTED_CURVES).SelectNodes(EXPORT_CURVE)
                For Each fittedCurveElement In fittedCurves
                    fittedCurve = New Curve(fittedCurveElement)
                    Me._fittedKineticCurves.Add(fittedCurve)
                Next fittedCurveElement

                Me._kineticResults = New Hashtable
                Dim resultsValues As System.Xml.XmlNodeList = kinetic.SelectNodes(_XML_CALCULATED_VALUES)
                Dim resultElement As System.Xml.XmlElement
                Dim resultArray As ArrayList
                For Each resultElement In resultsValues
                    resultArray = New ArrayList
                    ' Each line of the saved text becomes one Result through the Result
                    ' constructor that takes a string, kept in the saved order.
                    For Each resultValue As String In resultElement.InnerText.Split(CType(ControlChars.Lf, Char))
                        resultArray.Add(New Result(resultValue))
                    Next resultValue
                    Me._kineticResults.Add(resultElement.Attributes(_XML_CALCULATED_CURVE_NAME).Value, resultArray)
                Next resultElement
            End If

            ' The overlay is parsed before the version "1" conversion below. That conversion
            ' scales the time points by the scale value of the current x-axis unit, so it runs
            ' with the unit that is in effect after loading.
            Dim overlayNode As System.Xml.XmlElement = CType(evaluationNode.GetElementsByTagName("Overlay").Item(0), System.Xml.XmlElement)
            Me.ParseOverlayXMLNode(overlayNode, progressForm)

            ' In versions prior to 1.0.4 the concentration timepoints where 
            ' always in minutes so we have to convert them 
            ' to the new x axis unit
            If version = "1" Then
                ' Only version "1" files are rescaled. Files written by SaveToolXML carry "2" and
                ' keep their time points as loaded.
                RecalculateConcentrationChangeTimepoints()
            End If

            'set the isDirty flag since how the file is written has changed
            ' it is only written if isDirty = true
            Me._isDirty = False
        Catch ex
            Throw
        End Try
    End Sub
    Public ReadOnly Property SummaryResults() As System.Data.DataTable Implements IEvaluationTool.SummaryResults
        Get
            Return Me.CreateSummaryDataTable
        End Get
    End Property

    ''' <summary>
    ''' The main GUI reference is refreshed on every read, while the form is created only on the
    ''' first read and reused afterwards. FitCurves and SetAsFinalized use that stored reference, so
    ''' this property must be read before them.
    ''' </summary>
    Public ReadOnly Property TabPage(ByVal mainGUI As IMainGUI, ByVal tabPageSize As System.Drawing.Size) As System.Windows.Forms.TabPage Implements IEvaluationTool.TabPage
        Get
            Me._kineticsMainGUI = mainGUI
            If Me._kineticsForm Is Nothing Then
                Me._kineticsForm = New KineticsTabPageForm(Me, tabPageSize)
            End If
            Return Me._kineticsForm._kineticsTabPage
        End Get
    End Property

    Public ReadOnly Property ToolDescription() As String Implements IEvaluationTool.ToolDescription
        Get
            Return "Evaluate the kinetics of the interaction."
        End Get
    End Property
    ''' <summary>
    ''' Makes the evaluation usable for its current curves and then refreshes the tab page if it
    ''' exists. It runs its initialization only once: later calls keep the existing model, arguments
    ''' and concentration changes.
    ''' </summary>
    Public Sub Update() Implements IEvaluationTool.Update
        Dim addConcentrationChangeAtStart As Boolean
        ' On the first call that has curves and no arguments, the model falls back to OneToOne
        ' with its default argument set.
        If (Me._arguments Is Nothing) AndAlso (Me._curves.Count > 0) Then
            Me._kineticModel = KineticFitModel.OneToOne
            Me._arguments = Me.FitArgumentsOneToOne
            addConcentrationChangeAtStart = True
        End If
        For Each currentCurve As Curve In Me._curves
            ' Every curve without concentration changes gets a zero concentration at its XMin.
            ' CreateFitCurves and ConcentrationChangeRemove expect such a first change to exist.
            If Not Me._concentrationChanges.ContainsKey(currentCurve.Name) Then
                ConcentrationChangeAdd(currentCurve, currentCurve.XMin, 0)
            End If
            If addConcentrationChangeAtStart Then
                ' Curves are marked selected in the graph only on that first initialization, not
                ' on later updates.
                currentCurve.ZedGraphSelected = True
            End If
        Next

        If Not Me._kineticsForm Is Nothing Then
            Me._kineticsForm.UpdateConcentrationTable()
            Me._kineticsForm.UpdateResults()
        End If

    End Sub

    ''' <summary>
    ''' The fit arguments are rebuilt with fresh value arrays, so editing the copy's values leaves
    ''' this instance's arrays unchanged. All other state comes from the base Clone.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim copy As Kinetics = CType(MyBase.Clone(), Kinetics)
        ' Copy fit arguments
        copy.FitArguments = Me.CopyFitArguments(Me.FitArguments)
        Return copy
    End Function
    ''' <summary>
    ''' Disposes the tab page form and drops the fitter reference before the base overlay disposes,
    ''' so the next TabPage read creates a new form.
    ''' </summary>
    Public Overrides Sub Dispose()
        If Not Me._kineticsForm Is Nothing Then
            Me._kineticsForm.Dispose()
            Me._kineticsForm = Nothing
        End If
        If Not Me._fitter Is Nothing Then
            Me._fitter = Nothing
        End If
        MyBase.Dispose()
    End Sub

    Public Overrides ReadOnly Property DataType() As String
        Get
            Return "IEvaluationTool"
        End Get
    End Property

    ''' <summary>
    ''' Searches fitted curves, then residual curves, then the base overlay, and the first exact
    ''' name match wins. Fitted and residual names carry a suffix, so they do not collide with base
    ''' curve names.
    ''' </summary>
    Public Overrides Function FindCurve(ByVal name As String, ByRef myCurve As Curve) As Boolean
        Dim c As IEnumerator

        If Not Me._fittedKineticCurves Is Nothing OrElse Me._fittedKineticCurves.Count > 0 Then
            c = Me._fittedKineticCurves.GetEnumerator
            While c.MoveNext
                myCurve = CType(c.Current, Curve)
                If myCurve.Name.Equals(name) Then
                    Return True
                End If
            End While
        End If
        If Not Me._residualCurves Is Nothing OrElse Me._residualCurves.Count > 0 Then
            c = Me._residualCurves.GetEnumerator
            While c.MoveNext
                myCurve = CType(c.Current, Curve)
                If myCurve.Name.Equals(name) Then
                    Return True
                End If
            End While
        End If

        Return MyBase.FindCurve(name, myCurve)
    End Function
    ''' <summary>
    ''' Returns the curve FindCurve located. When no match exists, it falls back to the base
    ''' GetCurve.
    ''' </summary>
    Public Overrides Function GetCurve(ByVal name As String) As Curve
        Dim foundCurve As Curve = Nothing
        If Me.FindCurve(name, foundCurve) Then
            Return foundCurve
        Else
            Return MyBase.GetCurve(name)
        End If

    End Function
    ''' <summary>
    ''' In residual mode only residual curves are listed. Otherwise the fitted curves come first,
    ''' when results exist, followed by the base curves.
    ''' </summary>
    Public Overrides ReadOnly Property Curves() As System.Collections.ArrayList
        Get
            Dim curveList As ArrayList = New ArrayList

            If Me._showResiduals AndAlso Me._hasResults Then
                curveList.AddRange(Me._residualCurves)
            Else
                If Me._hasResults Then
                    curveList.AddRange(Me._fittedKineticCurves)
                End If
                curveList.AddRange(Me._curves)
            End If
            Return curveList
        End Get
    End Property
    ''' <summary>
    ''' With onlyBase True, only the base curves are returned, in their stored order.
    ''' GetStartValueArray and CreateFitCurves both depend on that order. Residual curves are
    ''' included only when results exist and residual mode is on.
    ''' </summary>
    Public Overloads ReadOnly Property Curves(ByVal onlyBase As Boolean) As System.Collections.ArrayList
        Get
            Dim curveList As ArrayList = New ArrayList
            If Not onlyBase AndAlso Me._hasResults AndAlso Me._showResiduals Then
                curveList.AddRange(Me._residualCurves)
            End If
            If Not onlyBase AndAlso Me._hasResults Then
                curveList.AddRange(Me._fittedKineticCurves)
            End If
            curveList.AddRange(Me._curves)
            Return curveList
        End Get
    End Property

#End Region

#Region " Internal Properties "
    ''' <summary>
    ''' Turning residuals on or off recalculates them only while the residual list is empty. Once
    ''' they are built, toggling just switches the list that Curves returns.
    ''' </summary>
    Friend Property ShowResiduals() As Boolean
        Get
            Return Me._showResiduals
        End Get
        Set(ByVal value As Boolean)
            Me._showResiduals = value
            If Me._residualCurves Is Nothing OrElse Me._residualCurves.Count = 0 Then
                Me.CalculateResiduals()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Re-evaluated on every read. With onlyBase True, position i is the i-th visible base curve.
    ''' That is the same order in which CreateFitCurves hands curves to the fitter, so per-curve
    ''' start values line up with fitted values.
    ''' </summary>
    Friend ReadOnly Property VisibleCurves(ByVal onlyBase As Boolean) As System.Collections.ArrayList
        Get
            Dim visible As New ArrayList
            For Each currentCurve As Curve In Me.Curves(onlyBase)
                If currentCurve.Visible Then
                    visible.Add(currentCurve)
                End If
            Next currentCurve
            Return visible
        End Get
    End Property
    Friend Property ShowErrors() As Boolean
        Get
            Return Me._showErrors
        End Get
        Set(ByVal value As Boolean)
            Me._showErrors = value
        End Set
    End Property
    Friend Property InFitStep() As Boolean
        Get
            Return Me._inFitStep
        End Get
        Set(ByVal Value As Boolean)
            Me._inFitStep = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the live table mapping a curve name to its per-set index. Changes made through it
    ''' are not marked dirty.
    ''' </summary>
    Public ReadOnly Property PerSetIds() As Hashtable
        Get
            Return Me._perSetHash
        End Get
    End Property
    ''' <summary>
    ''' The array is stored as given, not copied, and the evaluation is marked dirty so it is
    ''' written on the next save.
    ''' </summary>
    Public Property FitArguments() As FitArgument()
        Get
            Return Me._arguments
        End Get
        Set(ByVal Value As FitArgument())
            Me._arguments = Value
            Me._isDirty = True
        End Set
    End Property
    Public ReadOnly Property FitResults() As System.Collections.Hashtable
        Get
            Return Me._kineticResults
        End Get
    End Property
    ''' <summary>
    ''' Returns the live table. Callers that add entries directly must keep each list sorted,
    ''' because BinarySearch is used on it.
    ''' </summary>
    Public ReadOnly Property ConcentrationChanges() As System.Collections.Hashtable
        Get
            Return Me._concentrationChanges
        End Get
    End Property
    ''' <summary>
    ''' Default arguments are assigned only while no arguments exist. Switching the model after
    ''' arguments are set keeps the previous model's arguments until they are replaced through
    ''' FitArguments.
    ''' </summary>
    Friend Property FitModel() As KineticFitModel
        Get
            Return Me._kineticModel
        End Get
        Set(ByVal Value As KineticFitModel)
            Me._kineticModel = Value
            If Me._arguments Is Nothing Then
                Select Case Me._kineticModel
                    Case KineticFitModel.OneToOne
                        Me._arguments = Me.FitArgumentsOneToOne
                    Case KineticFitModel.OneToOneDepletionCorrected
                        Me._arguments = Me.FitArgumentsOneToOneDepletion
                    Case KineticFitModel.OneToOneDiffusionCorrected
                        Me._arguments = Me.FitArgumentsOneToOneDiffusion
                    Case KineticFitModel.OneToOneTwoState
                        Me._arguments = Me.FitArgumentsOneToOneTwoState
                    Case KineticFitModel.OneToTwo
                        Me._arguments = Me.FitArgumentsOneToTwo
                    Case KineticFitModel.DissociationRate
                        Me._arguments = Me.FitArgumentsDissociation
                    Case KineticFitModel.BivalentInteraction
                        Me._arguments = Me.FitArgumentsBivalent
                End Select
            End If
        End Set
    End Property
    Friend ReadOnly Property IMainGUI() As IMainGUI
        Get
            Return Me._kineticsMainGUI
        End Get
    End Property
#End Region

#Region " Internal Methods "
    ''' <summary>
    ''' Replaces the table wholesale. It neither sorts the lists nor marks the evaluation dirty.
    ''' </summary>
    Friend Sub SetConcentrationChanges(ByVal changes As Hashtable)
        Me._concentrationChanges = changes
    End Sub
    ''' <summary>
    ''' Curve names are collected first and removed in a second loop, because removing keys from a
    ''' Hashtable while enumerating its Keys throws InvalidOperationException.
    ''' </summary>
    Friend Sub UpdateConcentrationChanges()
        'removes the concentrationchange array for all curves
        '   that are no longer part of the kinetic.
        Dim notFoundArray As New ArrayList
        Dim myCurve As Curve
        Dim curveName As String

        'find the curves that should be removed
        For Each curveName In Me._concentrationChanges.Keys
            myCurve = Me.GetCurve(curveName)
            If myCurve Is Nothing Then
                notFoundArray.Add(curveName)
            End If
        Next curveName
        'remove them
        For Each curveName In notFoundArray
            Me._concentrationChanges.Remove(curveName)
        Next
    End Sub
    ''' <summary>
    ''' Builds fit input through CreateFitCurves, which also replaces the fitter instance, and
    ''' copies the list into a typed array of the same length.
    ''' </summary>
    Friend Function GetXYCCurves() As CurveXYC()
        ' Select only the visible curves
        ' Create CurvesXYC[] array
        Dim xycCurve As CurveXYC
        Dim counter As Integer = 0

        Dim fitCurves As ArrayList = Me.CreateFitCurves()
        Dim xycCurves(fitCurves.Count - 1) As CurveXYC

        For Each xycCurve In CType(fitCurves, ArrayList)
            xycCurves(counter) = xycCurve
            counter += 1
        Next xycCurve
        Return xycCurves
    End Function

    ''' <summary>
    ''' The prefix test is case-sensitive, so "KD1" and "ka1" use the scientific format while a name
    ''' such as "Rmax" uses the normal number format.
    ''' </summary>
    Friend Shared Function UseScientificNotation(ByVal argumentName As String) As Boolean
        If argumentName.StartsWith("ka") OrElse argumentName.StartsWith("kd") OrElse argumentName.StartsWith("kt") OrElse argumentName.StartsWith("nB") OrElse argumentName.StartsWith("vol") OrElse argumentName.StartsWith("KD") Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' The undo entry is recorded while the evaluation is still unfinalized, and the overview and
    ''' miniature are then refreshed. It needs the main GUI reference stored by TabPage.
    ''' </summary>
    Friend Sub SetAsFinalized()
        Me._kineticsMainGUI.AddUndo(Kinetics._UNDO_FINALIZED_ITEM + Me._displayName)
        Me._finalized = True
        Me._kineticsMainGUI.PopulateOverviewGUI()
        Me._kineticsMainGUI.UpdateMiniature()
    End Sub
    ''' <summary>
    ''' Builds new argument objects with cloned value arrays, passing only the name, type, values
    ''' and allow-negative flag. In FitCurves the copy then receives its scale from
    ''' ScaleFitArguments.
    ''' </summary>
    Friend Function CopyFitArguments(ByVal originalFitArguments As FitArgument()) As FitArgument()
        Dim copy(originalFitArguments.Length - 1) As FitArgument
        For j As Integer = 0 To originalFitArguments.Length - 1
            With originalFitArguments(j)
                copy(j) = New FitArgument(.name, .argumentType, CType(.fitVariable.Clone, Double()), .allowNegative)
            End With
        Next j
        Return copy
    End Function
    ''' <summary>
    ''' An existing entry for the curve is removed before the add, because Hashtable.Add throws on a
    ''' duplicate key, so the id is replaced rather than rejected.
    ''' </summary>
    Friend Sub AddPersetId(ByVal curveName As String, ByVal perSetId As Integer)
        If Me._perSetHash.ContainsKey(curveName) Then
            Me._perSetHash.Remove(curveName)
        End If
        Me._perSetHash.Add(curveName, perSetId)
        Me._isDirty = True
    End Sub
    ''' <summary>
    ''' Starts an empty table without marking the evaluation dirty.
    ''' </summary>
    Friend Sub ClearPerSetIds()
        Me._perSetHash = New Hashtable
    End Sub
    ''' <summary>
    ''' Returns the first default value of the named argument of the chosen model. When no argument
    ''' has that name, the function ends without a Return and yields 0, the default value of Double
    ''' in Visual Basic.
    ''' </summary>
    Friend Function GetDefaultFitVariableValue(ByVal model As Kinetics.KineticFitModel, ByVal name As String) As Double
        ' Load the correct arguments
        Dim arguments As FitArgument()
        Select Case model
            Case KineticFitModel.OneToOne
                arguments = Me.FitArgumentsOneToOne
            Case KineticFitModel.OneToOneDiffusionCorrected
                arguments = Me.FitArgumentsOneToOneDiffusion
            Case KineticFitModel.OneToOneDepletionCorrected
                arguments = Me.FitArgumentsOneToOneDepletion
            Case KineticFitModel.OneToOneTwoState
                arguments = Me.FitArgumentsOneToOneTwoState
            Case KineticFitModel.OneToTwo
                arguments = Me.FitArgumentsOneToTwo
            Case KineticFitModel.DissociationRate
                arguments = Me.FitArgumentsDissociation
            Case KineticFitModel.BivalentInteraction
                arguments = Me.FitArgumentsBivalent
            Case Else
                Throw New KineticException(KineticException.KineticExceptionType.UnknownFitModel)
        End Select
        'get value
        For j As Integer = 0 To arguments.Length - 1
            If arguments(j).name.Equals(name) Then
                Return arguments(j).fitVariable(0)
            End If
        Next j
    End Function
    Friend Function GetDefaultFitValues(ByVal model As Kinetics.KineticFitModel) As [FitArgument]()
        ' Load the correct arguments
        Dim arguments As FitArgument()
        Select Case model
            Case KineticFitModel.OneToOne
                arguments = Me.FitArgumentsOneToOne
            Case KineticFitModel.OneToOneDiffusionCorrected
                arguments = Me.FitArgumentsOneToOneDiffusion
            Case KineticFitModel.OneToOneDepletionCorrected
                arguments = Me.FitArgumentsOneToOneDepletion
            Case KineticFitModel.OneToOneTwoState
                arguments = Me.FitArgumentsOneToOneTwoState
            Case KineticFitModel.OneToTwo
                arguments = Me.FitArgumentsOneToTwo
            Case KineticFitModel.DissociationRate
                arguments = Me.FitArgumentsDissociation
            Case KineticFitModel.BivalentInteraction
                arguments = Me.FitArgumentsBivalent
            Case Else
                Throw New KineticException(KineticException.KineticExceptionType.UnknownFitModel)
        End Select
        Return arguments
    End Function
    ''' <summary>
    ''' Returns True when nothing blocks the request and False when it refuses. A curve without
    ''' changes returns True immediately.
    ''' </summary>
    Friend Function ConcentrationChangeRemove(ByVal curveName As String, ByVal timePoint As Double) As Boolean
        Dim concentration As ConcentrationChange
        Dim index As Integer = -1
        Dim concentrationArray As ArrayList = CType(Me._concentrationChanges.Item(curveName), ArrayList)

        If concentrationArray Is Nothing OrElse concentrationArray.Count = 0 Then
            Return True
        End If
        ' Next find the correct stope, continue to look for
        ' old stope (begining with index 0) until we have removed 
        ' the stope or until we don't have a stope to remove.

        concentration = New ConcentrationChange(timePoint, 0)

        ' ArrayList.BinarySearch returns the index of a match, or the bitwise complement of the
        ' insertion point when there is none. A result of -1 therefore means the time point sorts
        ' before every stored change.
        index = concentrationArray.BinarySearch(concentration)


        If index > 0 Then
            ' we found the stope, remove it.
            concentrationArray.RemoveAt(index)
            Me._isDirty = True
            Return True
        ElseIf index = -1 Then
            ' This means that we are trying to remove 
            ' a concentration change that starts 
            ' befor the first one

            ' if the new index is at position 0 this must
            ' be the first concentration change at Xmin so
            ' we can not remove it
            concentration = CType(concentrationArray.Item(0), ConcentrationChange)
            ' The call is refused only when the first stored change lies exactly at the curve's
            ' XMin. Any other first change lets the call report True.
            If concentration Is Nothing = False AndAlso concentration.TimePoint = Me.GetCurve(curveName).XMin Then
                Return False
            Else
                'Either there is no concentration change associated at
                ' time 0 or it has allready been removed.
                Return True
            End If
        Else
            'no concentration change to remove
            Return True
        End If
    End Function
    ''' <summary>
    ''' The curve must already have a change list, because BinarySearch is called on it without a
    ''' check. A change found at that time point has its concentration replaced in place. A missing
    ''' one is added and the list re-sorted only when addMissing is True. The evaluation is marked
    ''' dirty in every case.
    ''' </summary>
    Friend Sub ConcentrationChangeUpdate(ByVal curveName As String, ByVal timePoint As Double, ByVal value As Double, ByVal addMissing As Boolean)
        Dim concentration As ConcentrationChange
        Dim index As Integer
        Dim concentrationArray As ArrayList = CType(Me._concentrationChanges.Item(curveName), System.Collections.ArrayList)

        concentration = New ConcentrationChange(timePoint, value)
        index = concentrationArray.BinarySearch(concentration)


        If index >= 0 Then
            ' we found the concentration change, just update it.
            concentration = CType(concentrationArray.Item(index), ConcentrationChange)
            concentration.Concentration = value
        ElseIf addMissing Then
            concentration.Concentration = value
            ' the new stope was not found. Add it to the array and
            ' sort tha stopeList.
            concentrationArray.Add(concentration)
            concentrationArray.Sort()
        End If

        Me._isDirty = True
    End Sub
    ''' <summary>
    ''' The range check compares the unconverted time with the curve's XMin and XMax. The stored
    ''' time is multiplied by the scale value of the current x-axis unit, so with a scale value of
    ''' 60 a time of 2 is stored as 120. The duplicate check compares these stored values with exact
    ''' equality.
    ''' </summary>
    Friend Sub ConcentrationChangeAdd(ByVal curve As Curve, ByVal time As Double, ByVal concentration As Double)
        If time < curve.XMin OrElse time > curve.XMax Then
            Throw New KineticException(KineticException.KineticExceptionType.ConcentrationChangeOutsideCurve, curve.Name)
        End If
        'the concentration change is stoped in minutes (never anything else)
        ' but displayed in the used x-axis unit so convert it before adding it.
        Dim changeTemp As ConcentrationChange
        Dim changeArray As ArrayList
        Dim newChange As New ConcentrationChange(time * Run.GetXUnitScaleValue(Me.XAxisUnit), concentration)

        If Me._concentrationChanges.ContainsKey(curve.Name) = True Then

            changeArray = CType(Me._concentrationChanges.Item(curve.Name), ArrayList)

            ' make sure that no other concentration is at the same time point
            For Each changeTemp In changeArray
                If changeTemp.TimePoint = newChange.TimePoint Then
                    Throw New KineticException(KineticException.KineticExceptionType.OneConcentrationChangePerTimePointAllowed, curve.Name)
                End If
            Next
            ' add the new stope
            changeArray.Add(newChange)
            changeArray.Sort()
        Else
            changeArray = New System.Collections.ArrayList
            changeArray.Add(newChange)
            ' Add the stope to the BindArray and insert it in the stopeHash with curve name as key
            Me._concentrationChanges.Add(curve.Name, changeArray)
        End If
        Me._isDirty = True
    End Sub
    ''' <summary>
    ''' Empties the fitted curves, residuals and results and clears the results flag. The
    ''' concentration changes and fit arguments are kept.
    ''' </summary>
    Friend Sub ClearFittedResults()
        Me._fittedKineticCurves = New ArrayList
        Me._residualCurves = New ArrayList
        Me._kineticResults = New Hashtable
        Me._hasResults = False
    End Sub
    ''' <summary>
    ''' Runs one fit. It builds the fit curves, picks the target function, copies and scales the
    ''' arguments, prepares and starts the fitter, and then blocks in a loop until an event handler
    ''' clears _doingFit. On success it converts the fitter output into fitted curves and per-curve
    ''' Result lists, derives KD values, appends Chi2 and builds the residuals. The main GUI is
    ''' disabled for the whole run and enabled again at the end.
    ''' </summary>
    Friend Sub FitCurves(ByVal progressform As ProgressForm)
        Dim fitCurves As ArrayList = New ArrayList
        Dim fittedCurve As Curve = Nothing
        Dim argument As FitArgument
        Dim xyCurve As CurveXYC = New CurveXYC
        Dim target As RMath.targetfcn
        Dim kineticResult As Result = Nothing
        Dim dataUnit As String = Nothing
        Dim curveName As String = Nothing
        Dim kineticResultArray As ArrayList
        Dim argumentTypeCounter As Integer
        Dim chi2Unit As String

        Me._progressForm = progressform
        ' Fitting without any argument throws before anything is touched.
        If Me._arguments Is Nothing OrElse Me._arguments.Length = 0 Then
            Throw New KineticException(KineticException.KineticExceptionType.FitArgumentsMissing)
        End If
        ' Must run before FitPrepare, because it creates the fitter instance that FitPrepare and
        ' FitStart are called on.
        fitCurves = Me.CreateFitCurves

        Select Case Me._kineticModel
            Case KineticFitModel.OneToOne
                target = RMath.targetfcn.KineticsOneOne
            Case KineticFitModel.OneToOneDepletionCorrected
                target = RMath.targetfcn.KineticsOneOneDP
            Case KineticFitModel.OneToOneDiffusionCorrected
                target = RMath.targetfcn.KineticsOneOneDL
            Case KineticFitModel.OneToOneTwoState
                target = RMath.targetfcn.KineticsOneOneMB
            Case KineticFitModel.OneToTwo
                target = RMath.targetfcn.KineticsOneTwo
            Case KineticFitModel.DissociationRate
                target = RMath.targetfcn.KineticsOneOneDissociationOnly
            Case KineticFitModel.BivalentInteraction
                target = RMath.targetfcn.KineticsBivalent
            Case Else
                Throw New KineticException(KineticException.KineticExceptionType.UnknownFitModel)
        End Select

        ' Copy The fit arguments
        Dim fittedArguments As FitArgument() = Me.CopyFitArguments(Me._arguments)
        'scale the arguments
        Me.ScaleFitArguments(fittedArguments)

        ' Prepare the fit
        If Not Me._fitter.FitPrepare(fittedArguments, fitCurves, target, Me._yaxisLabel) Then
            ' A failed preparation throws before the GUI is disabled, so the GUI stays enabled.
            Throw New KineticException(KineticException.KineticExceptionType.FitFailed)
        End If

        ' Disable GUI
        Me._kineticsMainGUI.EnableGUI(False)

        ' Start the fit
        Me._doingFit = True
        ' The fitter reports back through its events. The loop below keeps the message pump
        ' running with DoEvents, so those events and the Abort button are handled, and checks the
        ' flag twice a second.
        Me._fitter.FitStart()

        'wait for the fit to finish
        While Me._doingFit = True
            Application.DoEvents()
            Thread.Sleep(500)
        End While

        ' Results are built only when the Finished handler ran. After an abort the previous
        ' results and flags are left as they were.
        If Me._fitResults = True Then
            Me._hasResults = True

            Me._fittedKineticCurves = New ArrayList
            ' get the result curves
            For Each xyCurve In Me._fitter.GetDisplayCurves
                'Scale Results
                ' Create crave
                fittedCurve = New Curve(xyCurve.id + Kinetics.FITTED_SUFFIX, "Kinetic fit to curve " + xyCurve.id, Me.ID, Color.Black)
                ' The fitted x values are divided by the scale value of the current x-axis unit.
                ' This converts them back from the seconds used by CreateFitCurves to the unit the
                ' curves are displayed in.
                fittedCurve.AppendDataRange(xyCurve.x, xyCurve.y)
                fittedCurve.ScaleX(1 / Run.GetXUnitScaleValue(Me.XAxisUnit))
                Me._fittedKineticCurves.Add(fittedCurve)
            Next xyCurve

            ' get the results from the fit argument
            fittedArguments = Me._fitter.FinalFitArguments

            ' Each argument adds exactly one Result to every fitted curve's list, so all lists get
            ' the same length and the same order. Entries are appended to any list already stored
            ' under the fitted curve's name. ClearFittedResults is what empties that table.
            For Each argument In fittedArguments
                argumentTypeCounter = 0
                ' create results for each curve
                For Each fittedCurve In Me._fittedKineticCurves
                    Select Case argument.argumentType
                        Case FitArgument.FitArgumentType.Global ' global
                            ' A common argument has a single fitted value, so every curve receives
                            ' fitVariable(0) and errorMeasures(0), each multiplied back by the
                            ' argument's scale.
                            kineticResult = New Result(argument.name, argument.fitVariable(0) * argument.scale, argument.unit, argument.errorMeasures(0) * argument.scale, Result.Scope.Global)
                        Case FitArgument.FitArgumentType.Local
                            ' A per_curve argument holds one value per fitted curve in fitter
                            ' order, so the counter steps once per curve. With three curves, the
                            ' curves get values 0, 1 and 2. The value and error are both
                            ' multiplied by the scale.
                            kineticResult = New Result(argument.name, argument.fitVariable(argumentTypeCounter) * argument.scale, argument.unit, argument.errorMeasures(argumentTypeCounter) * argument.scale, Result.Scope.Local)
                            argumentTypeCounter += 1
                        Case FitArgument.FitArgumentType.constant
                            ' A constant argument is indexed per curve like per_curve, but its
                            ' error is forced to zero and flagged as absent, so the tables never
                            ' show an error for it.
                            kineticResult = New Result(argument.name, argument.fitVariable(argumentTypeCounter) * argument.scale, argument.unit, argument.errorMeasures(argumentTypeCounter) * argument.scale, Result.Scope.Constant)
                            kineticResult.ErrorMeasure = 0
                            kineticResult.HasErrorMeasure = False
                            argumentTypeCounter += 1
                        Case FitArgument.FitArgumentType.PerSet
                            curveName = fittedCurve.Name.Replace(Kinetics.FITTED_SUFFIX, "")
                            ' A per_set argument is indexed by the set id stored for the source
                            ' curve, found by stripping the fitted suffix. Two curves in set 1
                            ' therefore both receive fitVariable(1).
                            kineticResult = New Result(argument.name, argument.fitVariable(CType(Me._perSetHash.Item(curveName), Integer)) * argument.scale, argument.unit, argument.errorMeasures(CType(Me._perSetHash.Item(curveName), Integer)) * argument.scale, Result.Scope.PerSet)
                    End Select
                    'add result
                    If Me._kineticResults.ContainsKey(fittedCurve.Name) Then
                        kineticResultArray = CType(Me._kineticResults.Item(fittedCurve.Name), ArrayList)
                        kineticResultArray.Add(kineticResult)
                    Else
                        kineticResultArray = New ArrayList
                        kineticResultArray.Add(kineticResult)
                        Me._kineticResults.Add(fittedCurve.Name, kineticResultArray)
                    End If
                Next fittedCurve
                ' dataUnit is set only when an argument named Bmax or Bzero exists, and then
                ' becomes that argument's unit followed by "^2". It is used as the Chi2 unit;
                ' otherwise Nothing is passed as the unit.
                If argument.name.Equals("Bmax") OrElse argument.name.Equals("Bmax") OrElse argument.name.Equals("Bzero") OrElse argument.name.Equals("Bmax") Then
                    dataUnit = argument.unit + "^2"
                End If
            Next argument

        'update the results with Kd and it's error
        '	whith the bivalent interation one to two model
        '	there can be up to four Kd so findout how many we have
        Me.UpdateResultsWithKD()

        ' add chi2
        chi2Unit = dataUnit
        ' One overall chi-square from the fitter is appended to the end of every curve's list,
        ' after the KD entries have been inserted, so Chi2 is the last entry of each list.
        For Each kineticResultArray In Me._kineticResults.Values
            kineticResultArray.Add(New Result("Chi2", Me._fitter.GetCHI2, chi2Unit))
        Next kineticResultArray
        End If

        Me.IsDirty = True

        ' Calculate residuals
        CalculateResiduals()

        ' Enable GUI
        Me._kineticsMainGUI.EnableGUI(True)
    End Sub


#End Region

#Region " Private Methods "



    ''' <summary>
    ''' Inserts a derived KD Result into each curve's list, right after the later of the ka and kd
    ''' entries it is computed from. For example, [ka1, kd1, ka2, kd2, Rmax] becomes [ka1, kd1, KD1,
    ''' ka2, kd2, KD2, Rmax]. The found flags are reset for each curve, while the Result variables
    ''' keep their last values and are read only when the matching flags are set.
    ''' </summary>
    Private Sub UpdateResultsWithKD()
        'Subroutine to find and add Kd to the result tables
        'for one to two, bivalent and two state interactions
        Dim kaFound1, kdFound1, kaFound2, kdFound2 As Boolean
        Dim ka1Result As Result = Nothing
        Dim kd1Result As Result = Nothing
        Dim ka2Result As Result = Nothing
        Dim kd2Result As Result = Nothing
        Dim indexKa1, indexKa2 As Integer
        Dim results As ArrayList
        Dim calculatedKD As Result
        Dim KDadded1 As Boolean

        For Each results In Me._kineticResults.Values

            kaFound1 = False
            kdFound1 = False
            kaFound2 = False
            kdFound2 = False
            KDadded1 = False

            Select Case Me._kineticModel
                ' For these two models each numbered pair gives its own KD. The index variable of
                ' a pair ends at the later of its two entries, so the KD lands after both of them.
                Case KineticFitModel.OneToTwo, KineticFitModel.BivalentInteraction
                    'load the ka1, kd1, ka2 and kd2 (if there is any) results
                    For i As Integer = 0 To results.Count - 1
                        calculatedKD = CType(results(i), Result)
                        If calculatedKD.Name.Contains("ka1") Then
                            ka1Result = calculatedKD
                            kaFound1 = True
                            indexKa1 = i
                        ElseIf calculatedKD.Name.Contains("kd1") Then
                            kd1Result = calculatedKD
                            kdFound1 = True
                            indexKa1 = i
                        ElseIf calculatedKD.Name.Contains("ka2") Then
                            ka2Result = calculatedKD
                            kaFound2 = True
                            indexKa2 = i
                        ElseIf calculatedKD.Name.Contains("kd2") Then
                            kd2Result = calculatedKD
                            kdFound2 = True
                            indexKa2 = i
                        End If
                    Next i

                    'for the first kon-koff pair
                    If kaFound1 Then
                        If kdFound1 Then
                            ' a Kd can be calculated
                            calculatedKD = CalculateKDResult(ka1Result, kd1Result)
                            ' Inserting KD1 shifts every later entry one position right, which is
                            ' why the second pair's index is incremented before KD2 is inserted.
                            results.Insert(indexKa1 + 1, calculatedKD)
                            KDadded1 = True
                        End If
                    End If

                    'for the second kon-koff pair
                    If kaFound2 Then
                        If kdFound2 Then
                            ' a Kd can be calculated
                            calculatedKD = CalculateKDResult(ka2Result, kd2Result)
                            If KDadded1 Then
                                indexKa2 += 1
                            End If
                            results.Insert(indexKa2 + 1, calculatedKD)
                        End If
                    End If


                ' The two-state model yields one combined KD, and only when all four rates were
                ' found. It is placed after the later of the ka2 and kd2 entries.
                Case KineticFitModel.OneToOneTwoState
                    'load the ka1, kd1, ka2 and kd2 (if there is any) results
                    For i As Integer = 0 To results.Count - 1
                        calculatedKD = CType(results(i), Result)
                        If calculatedKD.Name.Contains("ka1") Then
                            ka1Result = calculatedKD
                            kaFound1 = True
                            indexKa1 = i
                        ElseIf calculatedKD.Name.Contains("kd1") Then
                            kd1Result = calculatedKD
                            kdFound1 = True
                            indexKa1 = i
                        ElseIf calculatedKD.Name.Contains("ka2") Then
                            ka2Result = calculatedKD
                            kaFound2 = True
                            indexKa2 = i
                        ElseIf calculatedKD.Name.Contains("kd2") Then
                            kd2Result = calculatedKD
                            kdFound2 = True
                            indexKa2 = i
                        End If
                    Next i

                    If kaFound1 Then
                        If kdFound1 Then
                            If kaFound2 Then
                                If kdFound2 Then
                                    'all four values was found
                                    ' a Kd can be calculated
                                    calculatedKD = Calculate2StateKDResult(ka1Result, kd1Result, ka2Result, kd2Result)
                                    results.Insert(indexKa2 + 1, calculatedKD)
                                End If
                            End If
                        End If
                    End If

                ' All other models use the last results whose names contain "ka" and "kd". The
                ' tests are case-sensitive, so a result named "KD" does not match "kd".
                Case Else

                    'load the first ka kd pair found
                    For i As Integer = 0 To results.Count - 1
                        calculatedKD = CType(results(i), Result)
                        If calculatedKD.Name.Contains("ka") Then
                            ka1Result = calculatedKD
                            kaFound1 = True
                            indexKa1 = i
                        ElseIf calculatedKD.Name.Contains("kd") Then
                            kd1Result = calculatedKD
                            kdFound1 = True
                            indexKa1 = i
                        End If
                    Next i

                    'add the kd result
                    If kaFound1 Then
                        If kdFound1 Then
                            ' a Kd can be calculated
                            calculatedKD = CalculateKDResult(ka1Result, kd1Result)
                            results.Insert(indexKa1 + 1, calculatedKD)
                        End If
                    End If

            End Select
        Next results

    End Sub

    ''' <summary>
    ''' KD is kd divided by ka. The error is the average distance from KD to the two extreme ratios.
    ''' For ka = 1e5 ± 1e4 and kd = 1e-3 ± 1e-4, KD = 1e-8. The upper ratio 1.1e-3 / 9e4 gives
    ''' 2.22e-9 above it, the lower ratio 0.9e-3 / 1.1e5 gives 1.82e-9 below it, and the error is
    ''' their average, 2.02e-9.
    ''' </summary>
    Private Function CalculateKDResult(ByVal kaRes As Result, ByVal kdRes As Result) As Result
        'when errormeasure is to be calculated rmath is using the standard way 
        ' y(estimated) + /- errormeasure
        'this is _not_ the way to calculate errors on the kd values
        '		since ka and kd are fitted at the same time the error of 
        '		estimate of one can affect the error estimate of the other

        'The values are calculated by hand since only these results are available
        '		to display to the user

        'this method will calculate 1: the absolute kd value,
        '					and 2: the error by calculating the 
        '					four values, combining the error 
        Dim kd, error1, error2 As Double
        Dim kdName As String

        'load the name
        If kaRes.Name.EndsWith("1") Then
            kdName = "KD1"
        ElseIf kaRes.Name.EndsWith("2") Then
            kdName = "KD2"
        Else
            kdName = "KD"
        End If

        'calculate the kd values
        kd = kdRes.Value / kaRes.Value

        'error 1
        'find the expremes
        ' one = max ka, min kd = (kd + errorkd) / (ka - errorka)
        ' two = min ka, max kd = (kd - errorkd) / (ka + errorka)
        error1 = (kdRes.Value + kdRes.ErrorMeasure) / (kaRes.Value - kaRes.ErrorMeasure)
        error1 = error1 - kd
        error2 = kd - (kdRes.Value - kdRes.ErrorMeasure) / (kaRes.Value + kaRes.ErrorMeasure)
        'average
        error1 = (error1 + error2) / 2

        ' Get the scope used
        Dim scope As Result.Scope
        ' The resulting scope is whichever of the two scopes has the larger numeric enum value, so
        ' a KD mixing Global and Local takes the one ranked higher.
        If kdRes.ResultScope > kaRes.ResultScope Then
            scope = kdRes.ResultScope
        Else
            scope = kaRes.ResultScope
        End If

        Return New Result(kdName, kd, "M", error1, scope)
    End Function

    ''' <summary>
    ''' The combined KD is the product of the two ratios kd1/ka1 and kd2/ka2. Its error is half the
    ''' spread between the product of the upper extremes and the product of the lower extremes. For
    ''' example, ratios of 1e-8 and 0.5 give a KD of 5e-9.
    ''' </summary>
    Private Function Calculate2StateKDResult(ByVal ka1 As Result, ByVal kd1 As Result, ByVal ka2 As Result, ByVal kd2 As Result) As Result
        'Calculates the absolute Kd for the two state interaction model
        'kd = kd1/ka1 * kd2/ka2
        'kd_hi = (kd1 + errKd1)/(ka1 - errKa1) * (kd2 + errKd2)/(ka2 - errKa2)
        'kd_low = (kd1 - errKd1)/(ka1 + errKa1) * (kd2 - errKd2)/(ka2 + errKa2)
        'err = (kd_hi - kd_low)/2
        'We can't use the CalculateKDresult since there are two kd and ka pairs here

        Dim kd As Double
        Dim KD_hi, kd_low, error1 As Double
        Dim scope As Result.Scope
        Dim kdName As String = "KD"

        kd = kd1.Value / ka1.Value * (kd2.Value / ka2.Value)

        'error only in upper and low, middle is just the average
        KD_hi = (kd1.Value + kd1.ErrorMeasure) / (ka1.Value - ka1.ErrorMeasure) * (kd2.Value + kd2.ErrorMeasure) / (ka2.Value - ka2.ErrorMeasure)
        kd_low = (kd1.Value - kd1.ErrorMeasure) / (ka1.Value + ka1.ErrorMeasure) * (kd2.Value - kd2.ErrorMeasure) / (ka2.Value + ka2.ErrorMeasure)

        error1 = KD_hi - kd
        error1 += kd - kd_low
        error1 = error1 / 2

        'add together
        Dim scopes(3) As Integer
        scopes(0) = ka1.ResultScope
        scopes(1) = kd1.ResultScope
        scopes(2) = ka2.ResultScope
        scopes(3) = kd2.ResultScope
        ' After sorting, the last element is the largest numeric scope of the four inputs, and the
        ' combined KD takes that scope.
        Array.Sort(scopes)
        Dim sizeScope As Integer = scopes(scopes.Length - 1)

        scope = CType(sizeScope, Result.Scope)

        Return New Result(kdName, kd, "M", error1, scope)
    End Function

    'takes the first fit value as scale value and scales all fit values
    Private Sub ScaleFitArguments(ByRef arguments As FitArgument())
        Dim yMax As Double

        ' Each argument is divided by its own first value, which becomes its scale. For example,
        ' [2e5, 4e5] becomes [1, 2] with a scale of 2e5. A first value of zero gives a scale of 1,
        ' which avoids division by zero. FitCurves later multiplies fitted values and errors by
        ' the scale.
        For i As Integer = 0 To arguments.Length - 1
            ' Get scale value
            yMax = arguments(i).fitVariable(0)
            If yMax = 0 Then
                yMax = 1
            End If
            arguments(i).scale = yMax
            'update the fitvariables
            For j As Integer = 0 To arguments(i).fitVariable.Length - 1
                arguments(i).fitVariable(j) = arguments(i).fitVariable(j) / yMax
            Next j
        Next i
    End Sub
    ''' <summary>
    ''' Builds one fit curve for each visible base curve, in stored order. Each point carries its x,
    ''' its y and the concentration in effect at that time. It also replaces the fitter instance,
    ''' and it reads the curves with the x-axis unit switched to seconds, restoring the saved unit
    ''' after the loop.
    ''' </summary>
    Private Function CreateFitCurves() As ArrayList
        Dim fitCurves As ArrayList = New ArrayList
        Dim changes As ArrayList
        Dim concentration As Double
        Dim myCurve As Curve
        Dim xyCurve As CurveXYC = New CurveXYC
        Dim index As Integer
        Dim start As Double
        Dim myUnit As Run.XAxisUnits

        'Creates a fitCurve with added concentrationchanges
        'One Curve for every curve
        Me._fitter = New RMath("<RMATH_LICENSE_KEY>")
        'save the old xAxisUnit
        myUnit = Me.XAxisUnit
        ' Set XAxisUnit to seconds
        Me.SetXAXisUnit(Run.XAxisUnits.Seconds)

        For Each myCurve In Me._curves
            changes = CType(Me._concentrationChanges.Item(myCurve.Name), ArrayList)
            concentration = 0
            ' add area if curve is visible
            If myCurve.Visible Then
                xyCurve = New CurveXYC
                xyCurve.id = myCurve.Name
                'Add the subsetID
                If Me._perSetHash.ContainsKey(myCurve.Name) Then
                    xyCurve.subSetID = CType(Me._perSetHash.Item(myCurve.Name), Integer)
                End If
                index = 0
                ' start holds the time of the next pending concentration change. MaxValue means no
                ' further changes are pending, which also covers curves that have no change list.
                start = System.Double.MaxValue
                If Not changes Is Nothing AndAlso changes.Count > 0 Then
                    start = CType(changes.Item(index), ConcentrationChange).TimePoint
                End If
                ' add all points
                For j As Integer = 0 To myCurve.XArray.Length - 1
                    ' For x = [0, 10, 20, 30] with changes at 0 and 20, the sample at 0 takes the
                    ' first concentration directly. At 20 an extra point at 19.99, which is 20
                    ' minus a thousandth of the 10-unit step, is added with an undefined y and the
                    ' old concentration, and the new concentration then applies from 20 onward.
                    If myCurve.XArray(j) = start Then
                        ' add a point just before the new consentration to get the right "start".
                        If j > 0 Then
                            xyCurve.Add(myCurve.XArray(j) - (myCurve.XArray(j) - myCurve.XArray(j - 1)) / 1000, Me._fitter.GetUndefinedValue, concentration)
                        End If
                        'increase the concentration
                        concentration = CType(changes.Item(index), ConcentrationChange).Concentration
                        ' increase index and get t value
                        index += 1
                        If index <= changes.Count - 1 Then
                            start = CType(changes.Item(index), ConcentrationChange).TimePoint
                        Else
                            start = System.Double.MaxValue
                        End If
                    ElseIf myCurve.XArray(j) > start Then
                        'first add a new point at start.
                        concentration = CType(changes.Item(index), ConcentrationChange).Concentration
                        ' A change that falls between samples gets its own point at the exact
                        ' change time, with an undefined y. For a change at 15 in the curve above,
                        ' the point (15, undefined, new concentration) comes before the sample at
                        ' 20.
                        xyCurve.Add(start, Me._fitter.GetUndefinedValue, concentration)
                        ' increase index and get t value
                        index += 1
                        If index <= changes.Count - 1 Then
                            start = CType(changes.Item(index), ConcentrationChange).TimePoint
                        Else
                            start = System.Double.MaxValue
                        End If
                    End If
                    Dim val As Double
                    ' A y of Double.MaxValue marks a missing sample and is passed on as the
                    ' fitter's undefined value.
                    If myCurve.YArray(j) = System.Double.MaxValue Then
                        val = Me._fitter.GetUndefinedValue
                    Else
                        val = myCurve.YArray(j)
                    End If
                    xyCurve.Add(myCurve.XArray(j), val, concentration)
                Next
                ' add the curve
                fitCurves.Add(xyCurve)
            End If
        Next myCurve
        'put backt the saved xAxisUnit
        Me.SetXAXisUnit(myUnit)
        ' return the result
        Return fitCurves
    End Function
    ''' <summary>
    ''' Looks up the defaults of one argument in two levels, by model name and then by argument
    ''' name. It returns False when the section, the model entry or the argument entry is missing.
    ''' On success it hands out a clone, so callers can change it without altering the
    ''' configuration.
    ''' </summary>
    Private Function GetConfigParameters(ByVal model As KineticFitModel, ByVal argumentName As String, ByRef defaultFitParameters As DefaultFitParameter) As Boolean

        If Me._configuration Is Nothing Then
            Return False
        End If

        ' Get configuration information
        Dim parameters As Hashtable = CType(Me._configuration(model.ToString), Hashtable)
        If parameters Is Nothing Then
            Return False
        End If

        Dim parameter As DefaultFitParameter = CType(parameters(argumentName), DefaultFitParameter)
        If parameter Is Nothing Then
            Return False
        End If
        defaultFitParameters = CType(parameter.Clone, DefaultFitParameter)
        Return True
    End Function
    ''' <summary>
    ''' Unpacks the configured value text, scope and allow-negative flag of one argument. When no
    ''' configuration exists, the ByRef outputs are left unchanged and False is returned.
    ''' </summary>
    Private Function GetConfigParameters(ByVal model As KineticFitModel, ByVal argumentName As String, ByRef valueType As String, ByRef scope As FitArgument.FitArgumentType, ByRef allowNegative As Boolean) As Boolean

        Dim defaultParameters As DefaultFitParameter = Nothing
        Dim ok As Boolean = Me.GetConfigParameters(model, argumentName, defaultParameters)

        If ok Then
            valueType = defaultParameters.Value
            scope = defaultParameters.Scope
            allowNegative = defaultParameters.AllowNegative
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' The value text is either a literal number or a keyword resolved against this one curve. For
    ''' a curve with x from 0 to 600, "Xmid" gives 300 and "1/Xmid" gives 1/300. The C names behave
    ''' like their X counterparts, and an unknown keyword gives NaN.
    ''' </summary>
    Private Function GetNumericalValue(ByVal valueType As String, ByVal sourceCurve As Curve) As Double
        Dim value As Double
        If [Global].StringToDouble(valueType, value, True) Then
            Return value
        End If
        Select Case valueType
            Case "Xmin", "Cmin"
                Return sourceCurve.XMin
            Case "Xmax", "Cmax"
                Return sourceCurve.XMax
            Case "Xmid", "Cmid"
                Return (sourceCurve.XMin + sourceCurve.XMax) / 2
            Case "Ymin"
                Return sourceCurve.YMin
            Case "Ymax"
                Return sourceCurve.YMax
            Case "Ymid"
                Return (sourceCurve.YMin + sourceCurve.YMax) / 2
            Case "1/Xmid", "1/Cmid"
                Return 1 / ((sourceCurve.XMin + sourceCurve.XMax) / 2)
            Case "1/Ymid"
                Return 1 / ((sourceCurve.YMin + sourceCurve.YMax) / 2)
        End Select
        Return Double.NaN
    End Function
    ''' <summary>
    ''' Same keywords as the per-curve overload, but resolved over the combined range of all base
    ''' curves, including hidden ones. With curves spanning y 0 to 80 and 10 to 120, "Ymid" gives
    ''' 60.
    ''' </summary>
    Private Function GetNumericalValue(ByVal valueType As String) As Double
        Dim value As Double
        Dim xMax As Double = Double.MinValue
        Dim xMin As Double = Double.MaxValue
        Dim yMax As Double = Double.MinValue
        Dim yMin As Double = Double.MaxValue
        If [Global].StringToDouble(valueType, value, True) Then
            Return value
        End If
        For Each c As Curve In Me.Curves(True)
            If c.XMax > xMax Then
                xMax = c.XMax
            End If
            If c.XMin < xMin Then
                xMin = c.XMin
            End If
            If c.YMax > yMax Then
                yMax = c.YMax
            End If
            If c.YMin < yMin Then
                yMin = c.YMin
            End If
        Next

        Select Case valueType
            Case "Xmin", "Cmin"
                Return xMin
            Case "Xmax", "Cmax"
                Return xMax
            Case "Xmid", "Cmid"
                Return (xMin + xMax) / 2
            Case "Ymin"
                Return yMin
            Case "Ymax"
                Return yMax
            Case "Ymid"
                Return (yMin + yMax) / 2
            Case "1/Xmid", "1/Cmid"
                Return 1 / ((xMin + xMax) / 2)
            Case "1/Ymid"
                Return 1 / ((yMin + yMax) / 2)
        End Select
        Return Double.NaN
    End Function
    ''' <summary>
    ''' Builds start values for one argument. A common argument gets one value from all curves
    ''' together. per_curve, constant and per_set arguments get one value for each visible base
    ''' curve, in the order CreateFitCurves uses. Negative values are made positive unless negatives
    ''' are allowed.
    ''' </summary>
    Private Function GetStartValueArray(ByVal scope As FitArgument.FitArgumentType, ByVal valueType As String, ByVal allowNeg As Boolean) As Double()
        Dim values As Double() = Nothing
        Dim index As Integer
        Select Case scope
            Case FitArgument.FitArgumentType.Global
                ReDim values(0)
                values(0) = GetNumericalValue(valueType)
                If values(0) < 0 AndAlso Not allowNeg Then
                    values(0) = System.Math.Abs(values(0))
                End If
            Case FitArgument.FitArgumentType.Local, FitArgument.FitArgumentType.constant
                ReDim values(Me.VisibleCurves(True).Count - 1)
                index = 0
                For Each currentCurve As Curve In Me.VisibleCurves(True)
                    values(index) = GetNumericalValue(valueType, currentCurve)
                    If values(index) < 0 AndAlso Not allowNeg Then
                        values(index) = System.Math.Abs(values(index))
                    End If
                    index += 1
                Next
            Case FitArgument.FitArgumentType.PerSet
                ReDim values(Me.VisibleCurves(True).Count - 1)
                index = 0
                For Each currentCurve As Curve In Me.VisibleCurves(True)
                    values(index) = GetNumericalValue(valueType, currentCurve)
                    If values(index) < 0 AndAlso Not allowNeg Then
                        values(index) = System.Math.Abs(values(index))
                    End If
                    ' Each visible curve is registered as its own set, with an id equal to its
                    ' position. Three curves therefore start in sets 0, 1 and 2, matching the
                    ' three per_set start values.
                    AddPersetId(currentCurve.Name, index)
                    index += 1
                Next
        End Select
        Return values
    End Function
    ''' <summary>
    ''' Returns the highest y of the visible base curves and their number. When no curve is visible,
    ''' yMax is reported as 0 rather than Double.MinValue.
    ''' </summary>
    Private Sub GetCurveSetData(ByRef yMax As Double, ByRef numberOfCurves As Integer)
        yMax = System.Double.MinValue
        numberOfCurves = 0
        For Each currentCurve As Curve In Me.Curves(True)
            If currentCurve.Visible Then
                If currentCurve.YMax > yMax Then
                    yMax = currentCurve.YMax
                End If
                numberOfCurves += 1
            End If
        Next currentCurve

        If yMax = System.Double.MinValue Then
            yMax = 0
        End If
    End Sub
    ''' <summary>
    ''' Builds a single summary row. The evaluation name is the first cell, followed by one cell per
    ''' result position, and the cells are joined with "@" and split at the end. Position
    ''' listCounter is read from every curve's list, so all lists must have the same length and
    ''' order, which FitCurves ensures. Curves follow Hashtable enumeration order, so the order of
    ''' values within a cell is not fixed.
    ''' </summary>
    Private Function CreateSummaryDataTable() As System.Data.DataTable
        Dim table As System.Data.DataTable = New System.Data.DataTable(_PRINT_TABLE_NAME)
        Dim kinetic As DictionaryEntry
        Dim resultArray As ArrayList
        Dim listCounter As Integer
        Dim summaryString As String
        Dim columnName As String = Nothing
        Dim firstTime As Boolean
        Dim firstResult As Result
        Dim perSetAdded As ArrayList = New ArrayList
        Dim perSetId As Integer
        Dim arraySize As Integer

        summaryString = Nothing
        If Me._hasResults Then
            ' Add evaluation mane
            table.Columns.Add(New DataColumn("Evaluation", GetType(String)))
            'put together the result string
            summaryString = Me.DisplayName + "@"
            listCounter = 0
            Do
                ' outer loop, handles the rows
                For Each kinetic In Me._kineticResults
                    resultArray = CType(kinetic.Value, ArrayList)
                    'reset errormeasures
                    arraySize = resultArray.Count
                    ' The column header for this position is taken from the first curve visited.
                    ' firstTime is reset after every position, so exactly one column is added for
                    ' each position.
                    firstResult = CType(resultArray.Item(listCounter), Result)
                    If Not firstTime Then
                        If firstResult.HasUnit Then
                            columnName = String.Format("{0} ({1})", firstResult.Name, firstResult.Unit)
                        Else
                            columnName = firstResult.Name
                        End If
                        table.Columns.Add(New DataColumn(columnName, GetType(String)))
                        firstTime = True
                    End If

                    Select Case firstResult.ResultScope
                        Case Result.Scope.Global
                            ' just one global value
                            If Kinetics.UseScientificNotation(firstResult.Name) Then
                                summaryString += firstResult.Value.ToString([Global]._preferences.NumberFormatScientific)
                            Else
                                summaryString += firstResult.Value.ToString([Global]._preferences.NumberFormat)
                            End If
                            ' A global result has the same value for every curve, so only the
                            ' first curve's value is written and the remaining curves are skipped.
                            Exit For

                        Case Result.Scope.Local
                            If Kinetics.UseScientificNotation(firstResult.Name) Then
                                summaryString += firstResult.Value.ToString([Global]._preferences.NumberFormatScientific) + "; "
                            Else
                                summaryString += firstResult.Value.ToString([Global]._preferences.NumberFormat) + "; "
                            End If

                        Case Result.Scope.Constant
                            If Kinetics.UseScientificNotation(firstResult.Name) Then
                                summaryString += firstResult.Value.ToString([Global]._preferences.NumberFormatScientific) + "; "
                            Else
                                summaryString += firstResult.Value.ToString([Global]._preferences.NumberFormat) + "; "
                            End If

                        ' A per-set value is written once per set. The key combines the column
                        ' name and the set id, so two curves sharing set 1 add a single value to
                        ' that cell.
                        Case Result.Scope.PerSet
                            perSetId = CInt(Me._perSetHash.Item(CStr(kinetic.Key).Replace(FITTED_SUFFIX, "")))
                            If perSetAdded.IndexOf(columnName + perSetId.ToString) < 0 Then
                                If Kinetics.UseScientificNotation(firstResult.Name) Then
                                    summaryString += firstResult.Value.ToString([Global]._preferences.NumberFormatScientific) + "; "
                                Else
                                    summaryString += firstResult.Value.ToString([Global]._preferences.NumberFormat) + "; "
                                End If
                                perSetAdded.Add(columnName + perSetId.ToString)
                            End If
                    End Select

                Next kinetic

                ' Remove last "; "
                If summaryString.LastIndexOf("; ") = summaryString.Length - 2 Then
                    summaryString = summaryString.Substring(0, summaryString.Length - 2)
                End If
                'add a new row
                summaryString += "@"
                firstTime = False

                listCounter += 1
            Loop While (listCounter < arraySize)

            ' The final "@" is removed before splitting, so the number of cells equals the number
            ' of columns added.
            table.Rows.Add(summaryString.Substring(0, summaryString.Length - 1).Split("@"c))

        End If
        Return table
    End Function
    ''' <summary>
    ''' Renders the per-curve result table as RTF, with values formatted by CreateResultDataTable,
    ''' including errors when ShowErrors is on.
    ''' </summary>
    Private Function GetRTFResultTables() As String
        Dim table As DataTable = Me.CreateResultDataTable
        Return PrintTools.BuildTableRTF(table, True, False)
    End Function
    ''' <summary>
    ''' Splits the result columns into tables that fit a width of 727, repeating the curve column in
    ''' each one. For widths [100, 300, 300, 200], the first table holds columns 1 to 2, because 100
    ''' + 600 + 200 exceeds 727, and the second holds column 3.
    ''' </summary>
    Private Function GetStampaResultTables() As ArrayList
        Dim tableList As New ArrayList
        Dim widths() As Integer
        Dim tableCount As Integer = 0
        Dim table As System.Data.DataTable = Me.CreateResultDataTable
        Dim startColumn As Integer
        Dim previousWidths As Integer
        Dim i As Integer

        'determine the column widths
        widths = PrintTools.CalculatePrintColumnWidths(table)

        startColumn = 1
        previousWidths = 0
        For i = 1 To table.Columns.Count - 1
            If widths(0) + previousWidths + widths(i) > 727 Then
                tableList.Add(Me.CreateStampaResultTable(tableCount, table, widths, startColumn, i - 1))
                tableCount += 1
                startColumn = i
                previousWidths = 0
            End If
            previousWidths += widths(i)
        Next i

        ' When the For loop ends, i equals the column count, so i - 1 is the last column and the
        ' final slice is always emitted.
        tableList.Add(Me.CreateStampaResultTable(tableCount, table, widths, startColumn, i - 1))

        Return tableList
    End Function
    ''' <summary>
    ''' startCol and endCol are data-table column indices. Column 0 there is the curve name, so both
    ''' are shifted down by one to index into a curve's result list, and widths(i + 1) maps back to
    ''' the table column. Headers come from the first curve's list only.
    ''' </summary>
    Private Function CreateStampaResultTable(ByVal tableNumber As Integer, ByVal dt As System.Data.DataTable, ByVal widths() As Integer, ByVal startCol As Integer, ByVal endCol As Integer) As System.Xml.XmlElement
        Dim columns(1) As PrintTools.TableColumn
        Dim index As Integer
        Dim columnName As String
        Dim columnResult As Result
        Dim row As ArrayList

        columns(0).name = _PRINT_COLUMN_CURVE_NAME
        columns(0).label = EXPORT_CURVE_NAME
        columns(0).width = widths(0)
        columns(0).align = "Left"

        startCol -= 1
        endCol -= 1
        index = 1
        For Each row In Me._kineticResults.Values
            ' add columns
            ReDim Preserve columns(endCol - startCol + 1)
            For i As Integer = startCol To endCol
                columnResult = CType(row(i), Result)
                If columnResult.HasUnit Then
                    columnName = String.Format("{0} ({1})", columnResult.Name, columnResult.Unit)
                Else
                    columnName = columnResult.Name
                End If
                columns(index).name = columnName
                columns(index).label = columnName

                columns(index).width = widths(i + 1)
                columns(index).align = "Right"
                index += 1
            Next i
            Exit For
        Next row

        ' Every slice is created with the same position and size values and the same data source
        ' name, differing only in its numbered table name.
        Return PrintTools.CreateStampaTable(_PRINT_TABLE_NAME + CStr(tableNumber), 50, 550, 727, 25, _PRINT_TABLE_NAME, "", columns, Color.Black)
    End Function
    Private Function GetStampaResultValues() As ArrayList
        Dim resultValues As New ArrayList
        Dim resultTable As System.Data.DataTable = Me.CreateResultDataTable
        resultValues.Add(resultTable)
        Return resultValues
    End Function
    ''' <summary>
    ''' Builds one row per curve with the curve key first and one cell per result. Headers are taken
    ''' from the first curve's list only, so all lists must share their order. With ShowErrors on,
    ''' results that have an error show it as "value (±error)". The error always uses the scientific
    ''' format, even when the value does not.
    ''' </summary>
    Private Function CreateResultDataTable() As System.Data.DataTable
        Dim table As System.Data.DataTable = New System.Data.DataTable(_PRINT_TABLE_NAME)
        Dim kinetic As DictionaryEntry
        Dim firstTime As Boolean = True
        Dim columnName As String
        Dim kineticResult As Result
        Dim resultArray As ArrayList
        Dim value As String
        Dim valueArray As ArrayList = New ArrayList

        ' Add colults

        table.Columns.Add(New DataColumn(_PRINT_COLUMN_CURVE_NAME))

        For Each kinetic In Me._kineticResults
            'reset values array
            valueArray = New ArrayList
            valueArray.Add(CStr(kinetic.Key))

            resultArray = CType(kinetic.Value, ArrayList)
            For Each kineticResult In resultArray
                If firstTime Then
                    If kineticResult.HasUnit Then
                        columnName = String.Format("{0} ({1})", kineticResult.Name, kineticResult.Unit)
                    Else
                        columnName = kineticResult.Name
                    End If
                    table.Columns.Add(New DataColumn(columnName))
                End If

                'get the value betwean with the error if the ResultScope allows
                If Kinetics.UseScientificNotation(kineticResult.Name) Then
                    value = kineticResult.Value.ToString([Global]._preferences.NumberFormatScientific)
                    If Me._showErrors AndAlso kineticResult.HasErrorMeasure Then
                        value = String.Format("{0} (±{1})", value, kineticResult.ErrorMeasure.ToString([Global]._preferences.NumberFormatScientific))
                    End If
                    valueArray.Add(New DataColumn(value))
                Else
                    value = kineticResult.Value.ToString([Global]._preferences.NumberFormat)
                    If Me._showErrors AndAlso kineticResult.HasErrorMeasure Then
                        value = String.Format("{0} (±{1})", value, kineticResult.ErrorMeasure.ToString([Global]._preferences.NumberFormatScientific))
                    End If
                    valueArray.Add(New DataColumn(value))
                End If

            Next kineticResult
            firstTime = False
            table.Rows.Add(valueArray.ToArray)
        Next kinetic

        Return table

    End Function
    ''' <summary>
    ''' Builds one residual curve per visible base curve by subtracting its fitted curve, found
    ''' under the name plus the fitted suffix. Each residual keeps the base curve's color. Base
    ''' curves without a fit are skipped, and new residuals are appended to the existing list.
    ''' </summary>
    Private Sub CalculateResiduals()
        Dim fittedCurve As Curve
        Dim residualsScaled As Curve

        For Each currentCurve As Curve In Me.Curves(True)
            If currentCurve.Visible Then
                fittedCurve = Me.GetCurve(currentCurve.Name + Kinetics.FITTED_SUFFIX)
                If Not fittedCurve Is Nothing Then
                    residualsScaled = currentCurve.Subtract(String.Concat(currentCurve.Name, " residual"), fittedCurve)
                    residualsScaled.Description = String.Concat(currentCurve.Name, " fit residual")
                    residualsScaled.ZedGraphColor = currentCurve.ZedGraphColor
                    Me._residualCurves.Add(residualsScaled)
                End If
            End If
        Next currentCurve
    End Sub
    ''' <summary>
    ''' Multiplies every stored time point by the scale value of the current x-axis unit, using the
    ''' same conversion that ConcentrationChangeAdd applies to new changes. When the unit is seconds
    ''' the time points are left as they are.
    ''' </summary>
    Private Sub RecalculateConcentrationChangeTimepoints()
        ' The CalculateConcentrationChangeTimepoints method is used
        ' when loading older files where the version is < 4
        ' When result files are saved the FileClass version is set to null.
        ' Then the file is reloaded the concentration changes will
        ' be stored in minutes i.e like they where saved in 
        ' Version 4.

        ' If the current XAxisUnit is seconds the conc.changes
        ' are assumed to be in seconds and should not be recalculated
        If Me.XAxisUnit = Run.XAxisUnits.Seconds Then
            Exit Sub
        End If

        ' get the current scale value for the x unit
        Dim scaleXValue As Double = Run.GetXUnitScaleValue(Me.XAxisUnit)
        ' Recalculate every concentration change update the value so that
        ' the current x axis unit has a scale value so that it can be converted
        ' to minutes and timepoints be compatible with version 3 files.

        Dim changes As ArrayList
        Dim changeTemp As ConcentrationChange
        For Each changes In Me._concentrationChanges.Values
            For Each changeTemp In changes
                changeTemp.TimePoint = changeTemp.TimePoint * scaleXValue
            Next changeTemp
        Next changes

    End Sub
#End Region

#Region " Fitter Events "
    ''' <summary>
    ''' Ends the wait loop in FitCurves without results, so FitCurves skips building fitted curves
    ''' and keeps the previous results.
    ''' </summary>
    Private Sub _fitter_Aborted(ByVal msg As String) Handles _fitter.Aborted
        Try
            Me._doingFit = False
            Me._fitResults = False
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ends the wait loop and lets FitCurves read the fitter's curves and final arguments. A fit
    ''' that did not converge is treated the same way.
    ''' </summary>
    Private Sub _fitter_Finished(ByVal converged As Boolean, ByVal results As String) Handles _fitter.Finished
        ' Raised when the fit has successfully completed ( both failed and succeded fits )
        Me._doingFit = False
        Me._fitResults = True
    End Sub

    ''' <summary>
    ''' Shows only the text before the first "|" of the progress string, through the thread-safe
    ''' call so the form can be updated from the event.
    ''' </summary>
    Private Sub _fitter_Progress(ByVal iteration As Integer, ByVal chi2 As Double, ByVal progress As String) Handles _fitter.Progress
        ' Raised every third iteration. Use to show in progress form
        Me._progressForm.ProgressOperationThreadSafe(progress.Split("|"c)(0))
    End Sub
#End Region

#Region " Progress Form Events "
    Private Sub _progressForm_Abort() Handles _progressForm.Abort
        Try
            ' The button text tells the two requests apart. "Stop" ends the fit after the current
            ' iteration and keeps its results through the Finished event, while any other text
            ' asks for confirmation and then aborts.
            If Me._progressForm.ProgressAbortButtonText = "Stop" Then
                'the user wants to stop the fit and show the
                ' results so calculated, we know this by the form
                ' buttuntext change
                Me._fitter.FitStop()
                Me._progressForm.ProgressOperation = "Waiting for the current iteration to finish..."
                'change back button text for future
                Me._progressForm.ProgressAbortButtonText = "Abort"
            Else
                ' Nothing is aborted until the user confirms; the fitter's Aborted event then
                ' clears the wait flag in FitCurves.
                If MsgBox("The fit will be aborted and no result obtained." + Chr(10) + "Do you want to abort the fit?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "TraceDrawer") = MsgBoxResult.Yes Then
                    Me._fitter.FitAbort()
                    Me._progressForm.ProgressOperation = "Aborting the fit process..."
                End If
            End If

        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub
#End Region

End Class
