''' <summary>
''' Two IComparer classes put Curve objects in ascending order for non-generic sorts such as
''' Array.Sort or ArrayList.Sort. One orders by XMin, where the curve starts, and the other by
''' LigandConcentration.
''' </summary>
Public Class CurveStartComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim a As Curve = CType(x, Curve)
        Dim b As Curve = CType(y, Curve)

        ' The sign of the difference decides the result: XMin 2.5 against 1.0 gives 1.5, so a
        ' sorts after b. A NaN fails both tests and counts as equal.
        If a.XMin - b.XMin > 0 Then
            Return 1
        ElseIf a.XMin - b.XMin < 0 Then
            Return -1
        Else
            Return 0
        End If
    End Function
End Class


Public Class CurveConcentrationComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim a As Curve = CType(x, Curve)
        Dim b As Curve = CType(y, Curve)

        If a.LigandConcentration - b.LigandConcentration > 0 Then
            Return 1
        ElseIf a.LigandConcentration - b.LigandConcentration < 0 Then
            Return -1
        Else
            Return 0
        End If
    End Function
End Class
