''' <summary>
''' Default fit arguments of each concentration (reversed kinetics) model, built like those of
''' Kinetics from the reversedKineticsSection of the application configuration: scope, whether
''' negative values are allowed, and a value text turned into start values by GetStartValueArray.
''' The fitter reads conc, kd, Bmax, BI and ka (ka must be constant) for one-to-one, and conc, kd1,
''' Bmax1, kd2, BI, Bmax1OverBmax2, ka1Overka2 and ka1 for one-to-two; ka2 and Bmax2 come along for
''' the tab page, which keeps the known second rate and capacity in them. The FlexT variants use the
''' same arguments. An argument without an entry is left out.
''' </summary>
Partial Public Class ReversedKinetics

    Private Function FitArgumentsOneToOne() As rmathif.FitArgument()
        Return CreateFitArguments(ReversedKineticFitModel.ReversedKineticsOneToOne, "conc", "kd", "Bmax", "BI", "ka")
    End Function

    Private Function FitArgumentsOneToOneFlexT() As rmathif.FitArgument()
        Return CreateFitArguments(ReversedKineticFitModel.ReversedKineticsOneToOneFlexT, "conc", "kd", "Bmax", "BI", "ka")
    End Function

    Private Function FitArgumentsOneToTwo() As rmathif.FitArgument()
        Return CreateFitArguments(ReversedKineticFitModel.ReversedKineticsOneToTwo, "conc", "kd1", "Bmax1", "kd2", "BI", rmathif.RMath.FITARG_KIN_ONETWO_Bmax1OverBmax2, rmathif.RMath.FITARG_KIN_ONETWO_ka1Overka2, "ka1", "ka2", "Bmax2")
    End Function

    Private Function FitArgumentsOneToTwoFlexT() As rmathif.FitArgument()
        Return CreateFitArguments(ReversedKineticFitModel.ReversedKineticsOneToTwoFlexT, "conc", "kd1", "Bmax1", "kd2", "BI", rmathif.RMath.FITARG_KIN_ONETWO_Bmax1OverBmax2, rmathif.RMath.FITARG_KIN_ONETWO_ka1Overka2, "ka1", "ka2", "Bmax2")
    End Function

    Private Function CreateFitArguments(ByVal model As ReversedKineticFitModel, ByVal ParamArray names() As String) As rmathif.FitArgument()
        Dim arguments As New List(Of rmathif.FitArgument)
        Dim valueType As String = Nothing
        Dim scope As rmathif.FitArgument.FitArgumentType
        Dim allowNegative As Boolean
        For Each name As String In names
            If GetConfigParameters(model, name, valueType, scope, allowNegative) Then
                arguments.Add(New rmathif.FitArgument(name, scope, GetStartValueArray(scope, valueType, allowNegative), allowNegative))
            End If
        Next
        Return arguments.ToArray()
    End Function

    ''' <summary>
    ''' Hands out a copy of the current argument of that name when the evaluation uses this model
    ''' and the argument has this scope, so a fit dialog switching a scope back gets its values.
    ''' </summary>
    Friend Function GetFitArgument(ByVal model As ReversedKineticFitModel, ByVal name As String, ByVal type As rmathif.FitArgument.FitArgumentType, ByRef arg As rmathif.FitArgument) As Boolean
        If model <> _reversedKineticModel OrElse _arguments Is Nothing Then Return False
        For Each argument As rmathif.FitArgument In _arguments
            If argument.name.Equals(name) AndAlso argument.argumentType = type Then
                arg = New rmathif.FitArgument(argument.name, argument.argumentType, argument.fitVariable, argument.allowNegative)
                Return True
            End If
        Next
        Return False
    End Function

End Class
