Partial Public Class Curve

  ''' <summary>
  ''' Index of the first point holding the smallest stored y value, offset not applied. Gaps
  ''' (CURVE_VALUE_MISSING) are the largest Double, so they are only found when every point is a
  ''' gap; a curve without points gives -1.
  ''' </summary>
  Public Function GetMinPoint() As Integer
    If _yValues.Count = 0 Then Return -1
    Return _yValues.IndexOf(YMin)
  End Function

End Class
