Imports rmathif

''' <summary>
''' Default fit arguments of each kinetic model. Every argument of a model is built from its entry in
''' the kineticsSection of the application configuration: the scope, whether negative values are
''' allowed, and the value text, which GetStartValueArray turns into one start value or one per
''' visible curve (a number, or a keyword such as "Xmid" or "1/Ymid"). The names and sets are those
''' the fitter's model reads. An argument without an entry is left out, so the fitter then reports
''' it as missing.
''' </summary>
Partial Public Class Kinetics

    Private Function FitArgumentsOneToOne() As FitArgument()
        Return CreateFitArguments(KineticFitModel.OneToOne, "ka", "kd", "Bmax", "BI")
    End Function

    Private Function FitArgumentsOneToOneDiffusion() As FitArgument()
        Return CreateFitArguments(KineticFitModel.OneToOneDiffusionCorrected, "ka", "kd", RMath.FITARG_KIN_ONEONE_MTL_kt, "Bmax", "BI")
    End Function

    Private Function FitArgumentsOneToOneDepletion() As FitArgument()
        Return CreateFitArguments(KineticFitModel.OneToOneDepletionCorrected, "ka", "kd", "Bmax", "BI", RMath.FITARG_KIN_ONEONE_DEPL_nB, RMath.FITARG_KIN_ONEONE_DEPL_vol)
    End Function

    Private Function FitArgumentsOneToOneTwoState() As FitArgument()
        Return CreateFitArguments(KineticFitModel.OneToOneTwoState, "ka1", "kd1", "ka2", "kd2", "Bmax", "BI")
    End Function

    Private Function FitArgumentsOneToTwo() As FitArgument()
        Return CreateFitArguments(KineticFitModel.OneToTwo, "ka1", "kd1", "ka2", "kd2", "Bmax1", "Bmax2", "BI")
    End Function

    Private Function FitArgumentsDissociation() As FitArgument()
        Return CreateFitArguments(KineticFitModel.DissociationRate, RMath.FITARG_KIN_ONEONE_DISSONLY_Bzero, "kd")
    End Function

    Private Function FitArgumentsBivalent() As FitArgument()
        Return CreateFitArguments(KineticFitModel.BivalentInteraction, "ka1", "kd1", "ka2", "kd2", "Bmax", "BI")
    End Function

    Private Function CreateFitArguments(ByVal model As KineticFitModel, ByVal ParamArray names() As String) As FitArgument()
        Dim arguments As New List(Of FitArgument)
        Dim valueType As String = Nothing
        Dim scope As FitArgument.FitArgumentType
        Dim allowNegative As Boolean
        For Each name As String In names
            If Me.GetConfigParameters(model, name, valueType, scope, allowNegative) Then
                arguments.Add(New FitArgument(name, scope, Me.GetStartValueArray(scope, valueType, allowNegative), allowNegative))
            End If
        Next
        Return arguments.ToArray()
    End Function

    ''' <summary>
    ''' Hands out the current argument of that name when the evaluation uses this model and the
    ''' argument has this scope, so a fit dialog switching a scope back gets the values kept for it.
    ''' </summary>
    Friend Function GetFitArgument(ByVal model As KineticFitModel, ByVal name As String, ByVal type As FitArgument.FitArgumentType, ByRef arg As FitArgument) As Boolean
        If model <> Me._kineticModel OrElse Me._arguments Is Nothing Then Return False
        For Each argument As FitArgument In Me._arguments
            If argument.name.Equals(name) AndAlso argument.argumentType = type Then
                ' The constructor copies the values, so the dialog cannot change the stored ones.
                arg = New FitArgument(argument.name, argument.argumentType, argument.fitVariable, argument.allowNegative)
                Return True
            End If
        Next
        Return False
    End Function

End Class
