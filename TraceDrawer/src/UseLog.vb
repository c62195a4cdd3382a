''' <summary>
''' Accepts log entries tagged by event type, but AddEntry discards them.
''' </summary>
Public Class UseLog

    Public Enum eventType
        errormsg = 0
        other = 1
    End Enum

    Public Sub AddEntry(ByVal entry As String, ByVal eventTYpe As eventType)

    End Sub
End Class
