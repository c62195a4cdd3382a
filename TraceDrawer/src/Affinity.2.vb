Imports rmathif

''' <summary>
''' Default fit arguments of each affinity model, built from their entries in the affinitySection
''' of the application configuration. The value text is resolved against the merged concentration
''' plot by GetConfigParameters, so the plot must exist; the affinity fit has one curve, so every
''' argument gets one value. The names are those the fitter's models read. An argument without an
''' entry is left out.
''' </summary>
Partial Public Class Affinity

  Private Function FitArgumentsAffinity() As FitArgument()
    Return CreateFitArguments(AffinityFitModel.Affinity, RMath.FITARG_AFFINITY_KD, "Bmax")
  End Function

  Private Function FitArgumentsAffinityWithAggregation() As FitArgument()
    Return CreateFitArguments(AffinityFitModel.AffinityAggregation, RMath.FITARG_AFFINITY_KD, "Bmax", RMath.FITARG_AFFINITY_AggC)
  End Function

  Private Function FitArgumentsAffinityWithOffset() As FitArgument()
    Return CreateFitArguments(AffinityFitModel.AffinityOffset, RMath.FITARG_AFFINITY_KD, "Bmax", RMath.FITARG_AFFINITY_Offset)
  End Function

  Private Function FitArgumentsAffinityoneToTwo() As FitArgument()
    Return CreateFitArguments(AffinityFitModel.AffinityOneToTwo, RMath.FITARG_AFFINITY1t2_KD1, RMath.FITARG_AFFINITY1t2_KD2, "Bmax1", "Bmax2")
  End Function

  ''' <summary>
  ''' hiLo picks the EC50HiLo entries (signal falling with concentration), otherwise EC50LoHi.
  ''' </summary>
  Private Function FitArgumentsEC50(ByVal hiLo As Boolean) As FitArgument()
    Dim model As AffinityFitModel = AffinityFitModel.EC50LoHi
    If hiLo Then model = AffinityFitModel.EC50HiLo
    Return CreateFitArguments(model, RMath.FITARG_EC50_Top, RMath.FITARG_EC50_Bottom, RMath.FITARG_EC50_EC50, RMath.FITARG_EC50_HillSlope)
  End Function

  Private Function FitArgumentsLinear() As FitArgument()
    Return CreateFitArguments(AffinityFitModel.Linear, "k", "m")
  End Function

  Private Function CreateFitArguments(ByVal model As AffinityFitModel, ByVal ParamArray names() As String) As FitArgument()
    Dim arguments As New List(Of FitArgument)
    Dim value As Double
    Dim scope As FitArgument.FitArgumentType
    Dim allowNegative As Boolean
    For Each name As String In names
      If GetConfigParameters(model, name, value, scope, allowNegative) Then
        arguments.Add(New FitArgument(name, scope, New Double() {value}, allowNegative))
      End If
    Next
    Return arguments.ToArray()
  End Function

End Class
