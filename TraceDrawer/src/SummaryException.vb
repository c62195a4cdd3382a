''' <summary>
''' Thrown when an evaluation may not join a summary: RunCollection.AddRunToOverlay raises one type
''' per failed rule and the drop handlers turn Type into a line of their message.
''' </summary>
Public Class SummaryException
    Inherits System.Exception

    Public Enum SummaryExceptionType
        EvaluationClassMissmatch
        EvaluationTypeMissmatch
        EvaluationNotFinalized
    End Enum

    Private _type As SummaryExceptionType

    Public Sub New(ByVal exceptionType As SummaryExceptionType)
        MyBase.New(exceptionType.ToString())
        _type = exceptionType
    End Sub

    Public ReadOnly Property Type() As SummaryExceptionType
        Get
            Return _type
        End Get
    End Property

End Class
