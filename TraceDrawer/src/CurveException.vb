''' <summary>
''' An exception carrying a CurveExceptionType kind alongside the usual message and optional inner
''' exception. Each constructor builds the message from the kind's enum name and appends any extra
''' text after " : ". It stores the kind so callers can read it through Type.
''' </summary>
Public Class CurveException
    Inherits Exception

    Private _type As CurveExceptionType


    Public Sub New(ByVal exceptionType As CurveExceptionType)
        MyBase.New(exceptionType.ToString)
        Me._type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As CurveExceptionType, ByVal message As String)
        ' Kind NotEnoughDataPoints with the message "curve A" yields the text "NotEnoughDataPoints
        ' : curve A".
        MyBase.New(exceptionType.ToString & " : " & message)
        Me._type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As CurveExceptionType, ByVal innerException As Exception)
        MyBase.New(exceptionType.ToString, innerException)
        Me._type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As CurveExceptionType, ByVal message As String, ByVal innerException As Exception)
        MyBase.New(exceptionType.ToString & " : " & message, innerException)
        Me._type = exceptionType
    End Sub

    Public ReadOnly Property Type() As CurveExceptionType
        Get
            Return Me._type
        End Get
    End Property

    Public Enum CurveExceptionType
        CurveOverlap
        FailedToClone
        XYListUnequalLenths
        StartValueLargerThanEndValue
        StartValueOutsideCurve
        EndValueOutsideCurve
        FailedToParseXML
        InvalidReductionFactor
        NotEnoughDataPoints
    End Enum
End Class
