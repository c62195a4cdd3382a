''' <summary>
''' An exception for interval failures, tagged with a CurveIntervalExceptionType. Its message starts
''' with the kind's name, and any extra text follows " : ". CurveInterval throws it with
''' IntervalOutsideCurveBounds when its values cannot be calculated, and with FailedToParseXML,
''' wrapping the cause, when loading from XML fails.
''' </summary>
Public Class CurveIntervalException
    Inherits Exception

    Private _type As CurveIntervalExceptionType

    Public Sub New(ByVal exceptionType As CurveIntervalExceptionType)
        MyBase.New(exceptionType.ToString)
        Me._type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As CurveIntervalExceptionType, ByVal message As String)
        MyBase.New(exceptionType.ToString & " : " & message)
        Me._type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As CurveIntervalExceptionType, ByVal innerException As Exception)
        MyBase.New(exceptionType.ToString, innerException)
        Me._type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As CurveIntervalExceptionType, ByVal message As String, ByVal innerException As Exception)
        ' Kind FailedToParseXML for an interval named "Base" reads "FailedToParseXML : Base".
        MyBase.New(exceptionType.ToString & " : " & message, innerException)
        Me._type = exceptionType
    End Sub

    Public ReadOnly Property Type() As CurveIntervalExceptionType
        Get
            Return Me._type
        End Get
    End Property

    Public Enum CurveIntervalExceptionType

        IntervalOutsideCurveBounds
        FailedToParseXML
    End Enum

End Class
