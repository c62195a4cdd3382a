Imports LTAnalyzer

Public Class LTPlatePositionEventArgs
    Inherits EventArgs

    Private _pos As LTAnalyzer.LTPlatePosition = Nothing

    ''' <summary>
    ''' Keeps the result of pos.Clone() rather than pos itself; passing Nothing leaves Position
    ''' returning Nothing.
    ''' </summary>
    Public Sub New(ByVal pos As LTAnalyzer.LTPlatePosition)
        If pos Is Nothing = False Then
            _pos = pos.Clone()
        End If
    End Sub

    Public ReadOnly Property Position() As LTAnalyzer.LTPlatePosition
        Get
            Return _pos
        End Get
    End Property

End Class
