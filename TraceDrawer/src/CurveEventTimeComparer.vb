''' <summary>
''' Puts CurveEvent objects in ascending EventTime order for non-generic sorts; the sign of the time
''' difference decides, so 3.0 against 5.0 gives -1.
''' </summary>
Public Class CurveEventTimeComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim a As CurveEvent = CType(x, CurveEvent)
        Dim b As CurveEvent = CType(y, CurveEvent)

        If a.EventTime - b.EventTime > 0 Then
            Return 1
        ElseIf a.EventTime - b.EventTime < 0 Then
            Return -1
        Else
            Return 0
        End If
    End Function
End Class
