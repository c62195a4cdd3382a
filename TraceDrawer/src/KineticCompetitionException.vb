''' <summary>
''' Signals a failed kinetic competition analysis and keeps the failure kind as a typed value, so
''' callers can branch on Type without parsing the message. Every constructor stores that kind and
''' builds the message from the kind's name.
''' </summary>
Public Class KineticCompetitionException
    Inherits Exception

    Public Sub New(ByVal exceptionType As KineticExceptionType)
        MyBase.New(exceptionType.ToString)
        _type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As KineticExceptionType, ByVal message As String)
        ' The message is the kind's name, then " : ", then the text, for example "FitFailed : no
        ' convergence".
        MyBase.New(exceptionType.ToString & " : " & message)
        _type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As KineticExceptionType, ByVal innerException As Exception)
        MyBase.New(exceptionType.ToString, innerException)
        _type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As KineticExceptionType, ByVal message As String, ByVal innerException As Exception)
        MyBase.New(exceptionType.ToString & " : " & message, innerException)
        _type = exceptionType
    End Sub

    Public ReadOnly Property Type() As KineticExceptionType
        Get
            Return _type
        End Get
    End Property

    ''' <summary>
    ''' Only the constructors set this, so Type never changes after creation.
    ''' </summary>
    Private _type As KineticExceptionType

    Public Enum KineticExceptionType
        FitArgumentsMissing
        UnknownFitModel
        FitFailed
        ConcentrationChangeOutsideCurve
        OneConcentrationChangePerTimePointAllowed
    End Enum
End Class
