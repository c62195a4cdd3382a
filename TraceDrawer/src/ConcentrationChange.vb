''' <summary>
''' Records a concentration value at a time point. Instances order by time point alone, so a list or
''' array of them can be sorted into time order, and the Serializable attribute lets the framework's
''' serializers write them out.
''' </summary>
<System.Serializable()> Friend Class ConcentrationChange
    Implements System.IComparable

    Public Sub New(ByVal timePoint As Double, ByVal concentration As Double)
        _timePoint = timePoint
        _concentration = concentration
    End Sub
    Public Property Concentration() As Double
        Get
            Return _concentration
        End Get
        Set(ByVal Value As Double)
            _concentration = Value
        End Set
    End Property
    Public Property TimePoint() As Double
        Get
            Return _timePoint
        End Get
        Set(ByVal Value As Double)
            _timePoint = Value
        End Set
    End Property

    Private _concentration As Double
    Private _timePoint As Double


    ''' <summary>
    ''' Concentration is ignored, so two changes at the same time compare equal. Any argument that
    ''' is not a ConcentrationChange, Nothing included, throws rather than returning an ordering.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        If Not TypeOf (obj) Is ConcentrationChange Then
            Throw New System.Exception("Object not ConcentrationChange type")
        End If
        Return (TimePoint.CompareTo(CType(obj, ConcentrationChange).TimePoint))
    End Function

End Class
