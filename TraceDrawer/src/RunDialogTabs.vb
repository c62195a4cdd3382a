''' <summary>
''' General tab pages an evaluation tool can disable through DisableGeneralTabs; the values are
''' the MainForm.GeneralTabPages indexes Modification (1), Scale (2) and CurveIntervals (3).
''' </summary>
Public Enum RunDialogTabs
    haltCriteria = 1
    stimulationCriteria = 2
    output = 3
End Enum
