Imports System.Collections

Public Class IEvalToolComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        ' Sorts tools alphabetically by Name; an item that is not an IEvaluationTool raises
        ' InvalidCastException at the cast.
        Return String.Compare(DirectCast(x, IEvaluationTool).Name, _
                              DirectCast(y, IEvaluationTool).Name)

    End Function
End Class
