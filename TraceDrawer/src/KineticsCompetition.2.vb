Imports rmathif

''' <summary>
''' Default fit arguments of the two competition models, built from their entries in the
''' kineticsSection of the application configuration (the section Kinetics reads too): scope,
''' whether negative values are allowed, and a value text turned into start values by
''' GetStartValueArray. The names are those the fitter's models read; s1 and s2 stand at positions 3
''' and 6, where SignalPropertyValue writes the typed signal values. An argument without an entry
''' is left out. The per-set table is started afresh first, because GetStartValueArray adds every
''' visible curve to it again for a per-set argument.
''' </summary>
Partial Public Class KineticsCompetition

  Private Function FitArgumentsCompetition() As FitArgument()
    Return CreateFitArguments(CompetitionFitModel.OneOneCompetition, "ka1", "kd1", "Bmax", RMath.FITARG_KIN_CMP_s1, "ka2", "kd2", RMath.FITARG_KIN_CMP_s2, "BI")
  End Function

  Private Function FitArgumentsSelfCompetition() As FitArgument()
    Return CreateFitArguments(CompetitionFitModel.OneOneSelfCompetition, "ka", "kd", "Bmax", "BI")
  End Function

  Private Function CreateFitArguments(ByVal model As CompetitionFitModel, ByVal ParamArray names() As String) As FitArgument()
    Dim arguments As New List(Of FitArgument)
    Dim valueType As String = Nothing
    Dim scope As FitArgument.FitArgumentType
    Dim allowNegative As Boolean
    ClearPerSetIds()
    For Each name As String In names
      If GetConfigParameters(model, name, valueType, scope, allowNegative) Then
        arguments.Add(New FitArgument(name, scope, GetStartValueArray(scope, valueType), allowNegative))
      End If
    Next
    Return arguments.ToArray()
  End Function

End Class
