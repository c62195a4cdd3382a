''' <summary>
''' Holds one default for a fit argument: its value text, its scope and whether negative values are
''' accepted. All three are set once in the constructor and exposed read-only, so Clone just builds
''' a new instance from the same fields.
''' </summary>
Public Class DefaultFitParameter
    Implements ICloneable

    Public Sub New(ByVal value As String, ByVal scope As rmathif.FitArgument.FitArgumentType, ByVal allowNegative As Boolean)
        _value = value
        _scope = scope
        _allowNeagative = allowNegative
    End Sub

    Public ReadOnly Property Value() As String
        Get
            Return _value
        End Get
    End Property

    Public ReadOnly Property Scope() As rmathif.FitArgument.FitArgumentType
        Get
            Return _scope
        End Get
    End Property

    Public ReadOnly Property AllowNegative() As Boolean
        Get
            Return _allowNeagative
        End Get
    End Property

    ''' <summary>
    ''' The copy shares the same value string, which this class offers no way to change.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        'Populate the cloned product
        Dim newChild As New DefaultFitParameter(_value, _scope, _allowNeagative)

        'Return the cloned object
        Return (newChild)
    End Function

    Private _value As String
    Private _scope As rmathif.FitArgument.FitArgumentType
    Private _allowNeagative As Boolean

End Class
