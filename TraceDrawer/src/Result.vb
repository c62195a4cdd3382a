''' <summary>
''' Holds one named analysis value with an optional error measure, unit and scope, and converts it
''' to and from a single tab-separated line. The constructors fill in more fields step by step, and
''' all but the last set the scope to Global. The string constructor reads back the six fields that
''' GetSaveString writes, in the same order: name, value, error, error flag, unit and scope. Numbers
''' use the invariant culture both ways, so a line written under one regional setting parses under
''' another. The unit flag comes from whether the unit text is non-empty, but the properties can set
''' it separately afterwards.
''' </summary>
<System.Serializable()> _
Friend Class Result
    Public Enum Scope
        Constant
        [Global]
        Local
        PerSet
    End Enum

    Private _name As String
    Private _value As Double
    Private _hasError As Boolean
    Private _error As Double
    Private _unit As String
    Private _hasUnit As Boolean
    Private _scope As Scope

    ''' <summary>
    ''' Creates a new, empty Result.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Creates a new Result with no unit and no error
    ''' </summary>
    Public Sub New(ByVal name As String, _
                   ByVal value As Double)

        Me.New()
        _name = name
        _value = value
        _unit = ""
        _hasUnit = False

        _hasError = False
        _scope = Scope.[Global]
    End Sub

    ''' <summary>
    ''' Creates a new Result with no error
    ''' </summary>
    Public Sub New(ByVal name As String, _
                   ByVal value As Double, _
                   ByVal unit As String)

        Me.New()
        _name = name
        _value = value
        _unit = unit
        ' HasUnit becomes True only for a non-empty unit; in Visual Basic a Nothing unit compares
        ' equal to "", so it also leaves the flag False.
        If unit <> "" Then
            _hasUnit = True
        End If
        _hasError = False
        _scope = Scope.[Global]
    End Sub

    ''' <summary>
    ''' Creates a new Result
    ''' </summary>
    Public Sub New(ByVal name As String, _
                   ByVal value As Double, _
                   ByVal unit As String, _
                   ByVal errorMeasure As Double)
        Me.New()
        _name = name
        _value = value
        _unit = unit
        If unit <> "" Then
            _hasUnit = True
        End If
        ' This overload always marks the error as present, even when errorMeasure is zero.
        _hasError = True
        _error = errorMeasure
        _scope = Scope.[Global]
    End Sub

    ''' <summary>
    ''' Creates a new Result
    ''' </summary>
    Public Sub New(ByVal name As String, _
                   ByVal value As Double, _
                   ByVal unit As String, _
                   ByVal errorMeasure As Double, _
                   ByVal scope As Scope)
        Me.New()
        _unit = unit
        If unit <> "" Then
            _hasUnit = True
        End If
        _name = name
        _value = value
        _hasError = True
        _error = errorMeasure
        _scope = scope
    End Sub

    ''' <summary>
    ''' Creates a new result by parsing the string
    ''' </summary>
    Public Sub New(ByVal saveString As String)
        Me.New()

        ' Trimming drops the trailing line feed that GetSaveString appends, so the last field
        ' parses as a scope name.
        saveString = saveString.Trim
        ' At least six fields are needed, or indexing throws IndexOutOfRangeException; a tab
        ' inside the name would shift every field. For example, "Kd", tab, "1.5E-09", tab, "0",
        ' tab, "False", tab, "M", tab, "Global" gives name Kd, value 1.5E-09, no error, unit M and
        ' scope Global.
        Dim temp() As String = saveString.Split(New Char() {CChar(vbTab)})
        _name = temp(0)
        _value = Double.Parse(temp(1), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo)
        _error = Double.Parse(temp(2), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo)
        ' Boolean.Parse accepts the "True" or "False" text that Boolean.ToString writes, ignoring
        ' case.
        _hasError = Boolean.Parse(temp(3))
        _unit = temp(4)
        If _unit <> "" Then
            _hasUnit = True
        End If
        ' Enum.Parse matches the member name written by Scope.ToString; an unknown name throws
        ' ArgumentException.
        _scope = DirectCast(System.Enum.Parse(GetType(Scope), temp(5)), Scope)
    End Sub

    Friend Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal aName As String)
            _name = aName
        End Set
    End Property

    Friend Property Value() As Double
        Get
            Return _value
        End Get
        Set(ByVal value As Double)
            _value = value
        End Set
    End Property

    Friend Property ErrorMeasure() As Double
        Get
            Return _error
        End Get
        Set(ByVal anError As Double)
            _error = anError
        End Set
    End Property

    Friend Property HasErrorMeasure() As Boolean
        Get
            Return _hasError
        End Get
        Set(ByVal bError As Boolean)
            _hasError = bError
        End Set
    End Property

    Friend Property Unit() As String
        Get
            Return _unit
        End Get
        Set(ByVal aUnit As String)
            _unit = aUnit
        End Set
    End Property

    Friend Property HasUnit() As Boolean
        Get
            Return _hasUnit
        End Get
        Set(ByVal bUnit As Boolean)
            _hasUnit = bUnit
        End Set
    End Property

    Friend Property ResultScope() As Scope
        Get
            Return _scope
        End Get
        Set(ByVal aScope As Scope)
            _scope = aScope
        End Set
    End Property

    ''' <summary>
    ''' Writes the fields in the order the string constructor reads them, ending with a line feed so
    ''' several results can be joined into one text, one per line. The error value is written even
    ''' when the flag is False.
    ''' </summary>
    Public Function GetSaveString() As String
        Dim sb As New System.Text.StringBuilder

        sb.Append(_name)
        sb.Append(ControlChars.Tab)
        ' Invariant formatting always writes a period as the decimal separator, matching the
        ' invariant parse when the line is read back.
        sb.Append(_value.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        sb.Append(ControlChars.Tab)
        sb.Append(_error.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        sb.Append(ControlChars.Tab)
        sb.Append(_hasError.ToString)
        sb.Append(ControlChars.Tab)
        sb.Append(_unit)
        sb.Append(ControlChars.Tab)
        sb.Append(_scope.ToString)
        sb.Append(ControlChars.Lf)
        Return sb.ToString
    End Function
End Class
