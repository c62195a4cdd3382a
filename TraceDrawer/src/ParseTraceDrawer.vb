''' <summary>
''' Holds the run tab ids ReversedKinetics disables. The values are the same general tab indexes
''' the other tools return from DisableGeneralTabs: 1, 2 and 3.
''' </summary>
Public Class ParseTraceDrawer

    Public Enum RunTabID
        Help = 1
        ExtractCurve = 2
        Options = 3
    End Enum

End Class
