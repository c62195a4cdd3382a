''' <summary>
''' Holds one injection on a sensor channel: its start and end times, solution name, concentration
''' and whether it was a regeneration step. All values are set once by the constructor and exposed
''' through read-only properties, so an instance cannot change after creation. Values are stored
''' exactly as passed. The constructor takes channel before the regeneration flag, which differs
''' from the order of the properties.
''' </summary>
Public Class Injection
    Private _start As Double
    Private _end As Double
    Private _name As String
    Private _concentration As Double
    Private _regeneration As Boolean
    Private _channel As Integer

    Public Sub New(ByVal startTime As Double, ByVal endTime As Double, ByVal solution As String, _
                   ByVal concentration As Double, ByVal channel As Integer, ByVal isRegeneration As Boolean)
        _start = startTime
        _end = endTime
        _name = solution
        _concentration = concentration
        _channel = channel
        _regeneration = isRegeneration
    End Sub

    Public ReadOnly Property Channel() As Integer
        Get
            Channel = _channel
        End Get
    End Property

    Public ReadOnly Property StartTime() As Double
        Get
            Return _start
        End Get
    End Property

    Public ReadOnly Property EndTime() As Double
        Get
            Return _end
        End Get
    End Property

    Public ReadOnly Property Concentration() As Double
        Get
            Return _concentration
        End Get
    End Property

    Public ReadOnly Property Solution() As String
        Get
            Solution = _name
        End Get
    End Property

    Public ReadOnly Property IsRegeneration() As Boolean
        Get
            IsRegeneration = _regeneration
        End Get
    End Property

End Class
