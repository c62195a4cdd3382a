''' <summary>
''' Every constructor takes a category, stores it in _type and builds the message from the
''' category's enum name, so Type and Message always name the same category.
''' </summary>
Public Class RMathException : Inherits Exception
    Enum ExceptionType
        InvalidArgumentType
        MissingArgument
        InvalidLicense
        UnknownFitFunction
        InternalMathError
        FitFailed
        InitiationFailed
        TooFewDegreesOfFreedom
        TooFewParameters
        FailedToInterpretArgument
        SimulationFailed
        TooShortCurve
        ArgumentMustBeConstant
        ArgumentMustBeSameForAllCurves
    End Enum
    Private _type As ExceptionType
    Public Sub New(ByVal eType As ExceptionType)
        MyBase.New(eType.ToString)
        _type = eType
    End Sub
    Public Sub New(ByVal eType As ExceptionType, ByVal innerException As Exception)
        MyBase.New(eType.ToString, innerException)
        _type = eType
    End Sub


    ''' <summary>
    ''' The message is the enum name, a hyphen separator, then msg; for example, FitFailed with "no
    ''' convergence" gives "FitFailed - no convergence".
    ''' </summary>
    Public Sub New(ByVal eType As ExceptionType, ByVal msg As String)
        MyBase.New(eType.ToString & " - " & msg)
        _type = eType
    End Sub

    Public Sub New(ByVal eType As ExceptionType, ByVal msg As String, ByVal innerException As Exception)
        MyBase.New(eType.ToString & " - " & msg, innerException)
        _type = eType
    End Sub

    ''' <summary>
    ''' This is set only by the constructors, so it never changes after creation.
    ''' </summary>
    Public ReadOnly Property Type() As ExceptionType
        Get
            Return _type
        End Get
    End Property

End Class
