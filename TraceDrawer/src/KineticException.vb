''' <summary>
''' Tags each failure with a KineticExceptionType code, so callers can branch on Type instead of
''' parsing the message text. Every constructor builds the base message from the enum name, adds " :
''' " and the message when one is given, and passes on any inner exception.
''' </summary>
Public Class KineticException
    Inherits System.Exception

    Public Enum KineticExceptionType
        FitArgumentsMissing
        UnknownFitModel
        FitFailed
        ConcentrationChangeOutsideCurve
        OneConcentrationChangePerTimePointAllowed
    End Enum


    Private _type As KineticExceptionType
    Public Sub New(ByVal exceptionType As KineticExceptionType)
        MyBase.New(exceptionType.ToString())
        _type = exceptionType
    End Sub


    Public Sub New(ByVal exceptionType As KineticExceptionType, ByVal message As String)
        ' For example, UnknownFitModel with message "x" gives "UnknownFitModel : x".
        MyBase.New(exceptionType.ToString() & " : " & message)
        _type = exceptionType
    End Sub


    Public Sub New(ByVal exceptionType As KineticExceptionType, ByVal innerException As System.Exception)
        MyBase.New(exceptionType.ToString(), innerException)
        _type = exceptionType
    End Sub


    Public Sub New(ByVal exceptionType As KineticExceptionType, ByVal message As String, ByVal innerException As System.Exception)
        MyBase.New(exceptionType.ToString() & " : " & message, innerException)
        _type = exceptionType
    End Sub


    Public ReadOnly Property Type() As KineticExceptionType
        Get
            Return _type
        End Get
    End Property

End Class
