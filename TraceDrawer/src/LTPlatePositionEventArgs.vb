
Public Class LTPlatePositionEventArgs
    Inherits EventArgs

    Private _pos As LTPlatePosition = Nothing

    ''' <summary>
    ''' Keeps the result of pos.Clone() rather than pos itself; passing Nothing leaves Position
    ''' returning Nothing.
    ''' </summary>
    Public Sub New(ByVal pos As LTPlatePosition)
        If pos Is Nothing = False Then
            _pos = pos.Clone()
        End If
    End Sub

    Public ReadOnly Property Position() As LTPlatePosition
        Get
            Return _pos
        End Get
    End Property

End Class
