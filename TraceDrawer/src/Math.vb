Module MathFunctions
    ''' <summary>
    ''' Least-squares slope: sum((x-mx)(y-my)) / sum((x-mx)^2); the Sum-named variables hold the
    ''' means. Example: x {1,2,3}, y {2,4,6} gives 4/2 = 2. All-equal x gives 0/0, NaN.
    ''' </summary>
    Function Slope(ByVal xValues() As Double, ByVal yValues() As Double) As Double
        If Not xValues.Length = yValues.Length Then Throw New Exception("Arrays must be of equal length")
        Dim i As Integer
        Dim xValuesSum, yValuesSum, sumTopPart, sumBottomPart As Double
        Mean(xValues, xValuesSum, Nothing)
        Mean(yValues, yValuesSum, Nothing)

        For i = 0 To xValues.Length - 1
            sumTopPart = sumTopPart + (xValues(i) - xValuesSum) * (yValues(i) - yValuesSum)
            sumBottomPart = sumBottomPart + System.Math.Pow((xValues(i) - xValuesSum), 2)
        Next
        Return sumTopPart / sumBottomPart
    End Function

    ''' <summary>
    ''' Population standard deviation, dividing by N rather than N-1. Empty input gives NaN.
    ''' </summary>
    Sub Mean(ByVal values() As Double, ByRef mean As Double, ByRef SD As Double)
        Dim i As Integer
        Dim sum As Double = 0
        For i = 0 To values.Length - 1
            sum += values(i)
        Next
        mean = sum / values.Length

        sum = 0
        For i = 0 To values.Length - 1
            sum += System.Math.Pow(values(i) - mean, 2)
        Next
        SD = System.Math.Sqrt(sum / values.Length)
    End Sub

    ''' <summary>
    ''' Trapezoid-weighted mean: each interval's midpoint value times its share of the x span.
    ''' Example: x {0,1,3}, y {2,4,4} gives 3*(1/3) + 4*(2/3) ≈ 3.67. SD weighs samples equally.
    ''' </summary>
    Sub NonEquidistantMean(ByVal xValues() As Double, ByVal yValues() As Double, ByRef mean As Double, _
    ByRef SD As Double)
        Dim i As Integer
        'Mean
        Dim sum As Double = 0
        Dim factor As Double
        For i = 1 To xValues.Length - 1
            factor = (xValues(i) - xValues(i - 1)) / (xValues(xValues.Length - 1) - xValues(0))
            sum += (((yValues(i - 1) + yValues(i)) / 2) * factor)
        Next
        mean = sum

        'SD
        sum = 0
        For i = 0 To yValues.Length - 1
            sum += System.Math.Pow(yValues(i) - mean, 2)
        Next
        SD = System.Math.Sqrt(sum / (yValues.Length))
    End Sub

    ''' <summary>
    ''' Straight line through both points; the range check is inclusive. Example: (0,10), (10,20) at
    ''' x=4 gives k=1, m=10, so 14.
    ''' </summary>
    Function Interpolate(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, _
    ByVal xValue As Double) As Double

        If xValue < x1 OrElse xValue > x2 Then Throw New Exception( _
        String.Format("X value ({0}) is outside the interpolation range x1-x2 ({1} - {2}) ", xValue, x1, x2))
        Dim k As Double = (y2 - y1) / (x2 - x1)
        Dim m As Double = y1 - (x1 * k)
        Return k * xValue + m
    End Function
End Module
