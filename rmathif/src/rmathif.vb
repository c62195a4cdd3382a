Option Explicit On
Option Strict On

Imports rmathif.FitArgument
Imports rmathmc.Translation
Partial Public Class RMath




    '############################################################################
    'odeConvertXtoFA converts the parameter vector X into FitArguments
    '############################################################################

    Private Sub odeConvertXtoFA(ByRef myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, ByVal inX() As Double, ByVal errX() As Double)
        ' SubFitGroup walks every FitArgument in the array, whether or not the chosen model later
        ' searches for it.
        Dim SubFitGroup As Integer


        For SubFitGroup = 0 To (myFitArg.Length - 1)

            ' ReDim Preserve keeps existing error values and trims or extends the array to one
            ' slot per fitVariable entry, so the per-model routines can index slot j for every j.
            ' An argument whose fitVariable is Nothing raises an exception here.
            ReDim Preserve myFitArg(SubFitGroup).errorMeasures(myFitArg(SubFitGroup).fitVariable.Length - 1)
            ' Same length as fitVariable, because each slot records the X position that filled the
            ' fitVariable element at that index.
            ReDim Preserve myFitArg(SubFitGroup).VariableIndices(myFitArg(SubFitGroup).fitVariable.Length - 1)

        Next SubFitGroup

        ' The model decides both which names are looked up and the order in which they consume X,
        ' so the vector must have been packed for the same model.
        Select Case _fitFunction
            Case targetfcn.KineticsOneOne
                odeGetFA_OneOne(myFitArg, myCurveArrayList, inX, errX)

            Case targetfcn.KineticsOneOneDL
                odeGetFA_OneOneDL(myFitArg, myCurveArrayList, inX, errX)

            Case targetfcn.KineticsOneOneDP
                odeGetFA_OneOneDP(myFitArg, myCurveArrayList, inX, errX)

            Case targetfcn.KineticsOneOneDissociationOnly
                odeGetFA_OneOneDiss(myFitArg, myCurveArrayList, inX, errX)

            Case targetfcn.KineticsOneOneCMP
                odeGetFA_CMP(myFitArg, myCurveArrayList, inX, errX)

            Case targetfcn.KineticsOneOneSelfCMP
                odeGetFA_SelfCMP(myFitArg, myCurveArrayList, inX, errX)

            Case targetfcn.KineticsBivalent
                odeGetFA_BiVal(myFitArg, myCurveArrayList, inX, errX)

            Case targetfcn.KineticsOneTwo
                odeGetFA_OT(myFitArg, myCurveArrayList, inX, errX)


            Case targetfcn.KineticsOneOneMB
                odeGetFA_OOMB(myFitArg, myCurveArrayList, inX, errX)

            ' The FlexT variant reuses the non-FlexT layout, with the same names in the same
            ' order.
            Case targetfcn.ReverseKineticsOneOne, targetfcn.ReverseKineticsOneOneFlexT
                odeGetFA_RKOO(myFitArg, myCurveArrayList, inX, errX)

            ' As above, both reverse one-to-two variants read X through one layout.
            Case targetfcn.ReverseKineticsOneTwo, targetfcn.ReverseKineticsOneTwoFlexT
                odeGetFA_RKOT(myFitArg, myCurveArrayList, inX, errX)


            Case Else
                ' Reached before anything is written to fitVariable, though errorMeasures and
                ' VariableIndices have already been resized by the loop above.
                Throw New RMathException(RMathException.ExceptionType.UnknownFitFunction, "NOT IMPLEMENTED FOR THIS FITFUNCTION")

        End Select

    End Sub

    ''' <summary>
    ''' Depletion layout: ka, kd, Bmax, BI, then nB and vol. For example, suppose ka has three
    ''' entries, kd one, Bmax is constant, BI two, nB one and vol is constant. Then X(0..2) go to
    ''' ka, X(3) to kd, X(4..5) to BI and X(6) to nB, and X must hold at least seven entries.
    ''' </summary>
    Private Sub odeGetFA_OneOneDP(ByRef myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, ByVal tmpX() As Double, ByVal errX() As Double)
        Dim tmpVAGroupIndex As Integer
        Dim tmpSearchResult As Boolean, tmpVAvalue As Double, tmpVAerror() As Double, tmpFAIndex As Integer
        ' Must equal the number of names in the If chain and in the message array below.
        Dim maxSearchIndex As Integer = 6
        Dim i As Integer, j As Integer
        Dim tmpSearch() As String

        ' Running position in X and errX. It carries over from one argument to the next and is
        ' never reset inside the loop, which keeps the positions contiguous.
        tmpVAGroupIndex = 0

        ' One pass per name. The If chain picks this pass's name, so the search order and the
        ' message array must list the same names in the same order.
        For i = 0 To maxSearchIndex - 1

            ' tmpFAIndex receives the position in myFitArg of the matched argument, and every
            ' later step in this pass indexes through it.
            If i = 0 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 1 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 2 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 3 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 4 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_ONEONE_DEPL_nB, tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 5 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_ONEONE_DEPL_vol, tmpVAerror, tmpVAvalue, tmpFAIndex)


            ' A missing name aborts the whole conversion. Arguments already filled by earlier
            ' passes keep their new values.
            If Not tmpSearchResult Then
                tmpSearch = New String() {"ka", "kd", "Bmax", "BI", FITARG_KIN_ONEONE_DEPL_nB, FITARG_KIN_ONEONE_DEPL_vol}
                ' tmpSearch(i) supplies the name of the failed pass as the exception text.
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, tmpSearch(i))
            End If

            ' Allocates an error array that was never created, sizing it from VariableIndices.
            ' After odeConvertXtoFA that length equals fitVariable's.
            If myFitArg(tmpFAIndex).errorMeasures Is Nothing Then
                ReDim myFitArg(tmpFAIndex).errorMeasures(myFitArg(tmpFAIndex).VariableIndices.Length - 1)
            End If

            ' Constant arguments are found and validated but take nothing from X, so the next
            ' fitted argument starts at the same position.
            If Not myFitArg(tmpFAIndex).argumentType = FitArgumentType.Constant Then

                ' One X entry per fitVariable element, in element order. A zero-length fitVariable
                ' consumes nothing.
                For j = 0 To (myFitArg(tmpFAIndex).fitVariable.Length - 1)
                    ' tmpX and errX are read at the same position, so the error vector must line
                    ' up entry for entry with the parameter vector. If the vector is shorter than
                    ' the total of non-constant entries, an IndexOutOfRangeException is raised.
                    myFitArg(tmpFAIndex).fitVariable(j) = tmpX(tmpVAGroupIndex)
                    myFitArg(tmpFAIndex).errorMeasures(j) = errX(tmpVAGroupIndex)
                    ' Keeps the mapping from argument element to vector position on the argument
                    ' itself.
                    myFitArg(tmpFAIndex).VariableIndices(j) = tmpVAGroupIndex
                    tmpVAGroupIndex = tmpVAGroupIndex + 1
                Next j

            End If

        Next i

    End Sub

    ''' <summary>
    ''' Mass-transport layout: ka, kd, kt, Bmax, BI. With every argument single-valued and fitted,
    ''' X(2) is kt, X(3) Bmax and X(4) BI. Making kt constant shifts Bmax to X(2) and BI to X(3).
    ''' </summary>
    Private Sub odeGetFA_OneOneDL(ByRef myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, ByVal tmpX() As Double, ByVal errX() As Double)
        Dim tmpSearchResult As Boolean, tmpVAvalue As Double, tmpVAerror() As Double, tmpFAIndex As Integer
        ' Five names, matching the five-entry message array.
        Dim maxSearchIndex As Integer = 5
        Dim i As Integer, j As Integer, tmpVAGroupIndex As Integer
        Dim tmpSearch() As String

        ' Starts at the head of X. This routine assumes the vector holds nothing but this model's
        ' arguments.
        tmpVAGroupIndex = 0
        For i = 0 To maxSearchIndex - 1

            If i = 0 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 1 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 2 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_ONEONE_MTL_kt, tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 3 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 4 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", tmpVAerror, tmpVAvalue, tmpFAIndex)


            ' The exception names the argument that FindArgument could not match, taken from the
            ' same position in the list.
            If Not tmpSearchResult Then
                tmpSearch = New String() {"ka", "kd", FITARG_KIN_ONEONE_MTL_kt, "Bmax", "BI"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, tmpSearch(i))
            End If

            ' Sized from VariableIndices, which the dispatcher keeps equal in length to
            ' fitVariable.
            If myFitArg(tmpFAIndex).errorMeasures Is Nothing Then
                ReDim myFitArg(tmpFAIndex).errorMeasures(myFitArg(tmpFAIndex).VariableIndices.Length - 1)
            End If

            ' A constant kt, for instance, is still required to exist but leaves the following
            ' positions to Bmax.
            If Not myFitArg(tmpFAIndex).argumentType = FitArgumentType.Constant Then

                For j = 0 To (myFitArg(tmpFAIndex).fitVariable.Length - 1)
                    myFitArg(tmpFAIndex).fitVariable(j) = tmpX(tmpVAGroupIndex)
                    ' The error estimate travels with its parameter, so errorMeasures(j) always
                    ' describes fitVariable(j).
                    myFitArg(tmpFAIndex).errorMeasures(j) = errX(tmpVAGroupIndex)
                    myFitArg(tmpFAIndex).VariableIndices(j) = tmpVAGroupIndex
                    ' Advancing here, not per name, is what lets a multi-entry argument occupy
                    ' several consecutive slots.
                    tmpVAGroupIndex = tmpVAGroupIndex + 1
                Next j

            End If

        Next i

    End Sub

    ''' <summary>
    ''' Basic one-to-one layout: ka, kd, Bmax, BI. If ka and kd hold two fitVariable entries each
    ''' while Bmax and BI hold one, then X(0..1) is ka, X(2..3) kd, X(4) Bmax and X(5) BI.
    ''' </summary>
    Private Sub odeGetFA_OneOne(ByRef myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, ByVal tmpX() As Double, ByVal errX() As Double)
        Dim tmpSearchResult As Boolean, tmpVAvalue As Double, tmpVAerror() As Double, tmpFAIndex As Integer
        ' Four names, matching the four-entry message array.
        Dim maxSearchIndex As Integer = 4
        Dim i As Integer, j As Integer, tmpVAGroupIndex As Integer
        Dim tmpSearch() As String

        tmpVAGroupIndex = 0
        ' Names are resolved in order, so an earlier argument's entry count fixes where every
        ' later one begins in X.
        For i = 0 To maxSearchIndex - 1

            If i = 0 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 1 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 2 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 3 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", tmpVAerror, tmpVAvalue, tmpFAIndex)

            ' Nothing in this pass is written when the lookup fails, because the throw comes
            ' before any assignment.
            If Not tmpSearchResult Then
                tmpSearch = New String() {"ka", "kd", "Bmax", "BI"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, tmpSearch(i))
            End If

            ' Only reached with a valid tmpFAIndex, since a failed lookup has already thrown.
            If myFitArg(tmpFAIndex).errorMeasures Is Nothing Then
                ReDim myFitArg(tmpFAIndex).errorMeasures(myFitArg(tmpFAIndex).VariableIndices.Length - 1)
            End If

            ' Constant arguments leave fitVariable as it was, keeping whatever value they held
            ' before the fit.
            If Not myFitArg(tmpFAIndex).argumentType = FitArgumentType.Constant Then

                For j = 0 To (myFitArg(tmpFAIndex).fitVariable.Length - 1)
                    myFitArg(tmpFAIndex).fitVariable(j) = tmpX(tmpVAGroupIndex)
                    ' Same X position as the parameter, giving the error for this element.
                    myFitArg(tmpFAIndex).errorMeasures(j) = errX(tmpVAGroupIndex)
                    myFitArg(tmpFAIndex).VariableIndices(j) = tmpVAGroupIndex
                    tmpVAGroupIndex = tmpVAGroupIndex + 1
                Next j

            End If

        Next i

    End Sub

    ''' <summary>
    ''' Looks up the same four names in the same order as odeGetFA_OneOne, so a vector packed for
    ''' either layout reads identically through the other.
    ''' </summary>
    Private Sub odeGetFA_SelfCMP(ByRef myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, ByVal tmpX() As Double, ByVal errX() As Double)
        Dim tmpSearchResult As Boolean, tmpVAvalue As Double, tmpVAerror() As Double, tmpFAIndex As Integer
        ' Four passes, one for each of ka, kd, Bmax and BI.
        Dim maxSearchIndex As Integer = 4
        Dim i As Integer, j As Integer, tmpVAGroupIndex As Integer
        Dim tmpSearch() As String

        tmpVAGroupIndex = 0
        ' If the same FitArgument were matched by two names, its elements would be overwritten by
        ' the later pass, and its VariableIndices would point at the later positions.
        For i = 0 To maxSearchIndex - 1

            If i = 0 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 1 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 2 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 3 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", tmpVAerror, tmpVAvalue, tmpFAIndex)

            ' Any of the four names being absent stops the conversion with a
            ' FailedToInterpretArgument error.
            If Not tmpSearchResult Then
                tmpSearch = New String() {"ka", "kd", "Bmax", "BI"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, tmpSearch(i))
            End If

            If myFitArg(tmpFAIndex).errorMeasures Is Nothing Then
                ReDim myFitArg(tmpFAIndex).errorMeasures(myFitArg(tmpFAIndex).VariableIndices.Length - 1)
            End If

            ' Only non-constant arguments consume X, so the total of their fitVariable lengths
            ' must equal the number of entries the optimizer fitted.
            If Not myFitArg(tmpFAIndex).argumentType = FitArgumentType.Constant Then

                For j = 0 To (myFitArg(tmpFAIndex).fitVariable.Length - 1)
                    myFitArg(tmpFAIndex).fitVariable(j) = tmpX(tmpVAGroupIndex)
                    myFitArg(tmpFAIndex).errorMeasures(j) = errX(tmpVAGroupIndex)
                    ' Position recorded per element, for example 0 and 1 for a two-entry ka at the
                    ' head of X.
                    myFitArg(tmpFAIndex).VariableIndices(j) = tmpVAGroupIndex
                    tmpVAGroupIndex = tmpVAGroupIndex + 1
                Next j

            End If

        Next i

    End Sub

    ''' <summary>
    ''' Competition layout of eight names: ka1, kd1, ka2, kd2, s1, s2, Bmax, BI. Entries are grouped
    ''' by argument rather than interleaved. With every argument single-valued and s2 constant, Bmax
    ''' lands at X(5) and BI at X(6).
    ''' </summary>
    Private Sub odeGetFA_CMP(ByRef myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, ByVal tmpX() As Double, ByVal errX() As Double)
        Dim tmpSearchResult As Boolean, tmpVAvalue As Double, tmpVAerror() As Double, tmpFAIndex As Integer
        ' Eight names, matching both the If chain and the message array.
        Dim maxSearchIndex As Integer = 8
        Dim i As Integer, j As Integer, tmpVAGroupIndex As Integer
        Dim tmpSearch() As String

        tmpVAGroupIndex = 0
        ' Both rate pairs come first, so their positions do not depend on whether s1, s2, Bmax or
        ' BI are fitted.
        For i = 0 To maxSearchIndex - 1

            If i = 0 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka1", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 1 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd1", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 2 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka2", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 3 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd2", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 4 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_CMP_s1, tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 5 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_CMP_s2, tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 6 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 7 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", tmpVAerror, tmpVAvalue, tmpFAIndex)

            ' The message array mirrors the search order, so index i names the argument that was
            ' not found.
            If Not tmpSearchResult Then
                tmpSearch = New String() {"ka1", "kd1", "ka2", "kd2", FITARG_KIN_CMP_s1, FITARG_KIN_CMP_s2, "Bmax", "BI"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, tmpSearch(i))
            End If

            If myFitArg(tmpFAIndex).errorMeasures Is Nothing Then
                ReDim myFitArg(tmpFAIndex).errorMeasures(myFitArg(tmpFAIndex).VariableIndices.Length - 1)
            End If

            ' If s1 or s2 is constant, Bmax and BI move one position earlier in X for each such
            ' constant.
            If Not myFitArg(tmpFAIndex).argumentType = FitArgumentType.Constant Then

                For j = 0 To (myFitArg(tmpFAIndex).fitVariable.Length - 1)
                    myFitArg(tmpFAIndex).fitVariable(j) = tmpX(tmpVAGroupIndex)
                    myFitArg(tmpFAIndex).errorMeasures(j) = errX(tmpVAGroupIndex)
                    ' Holds positions such as 4 for a single fitted s1 when all four rates are
                    ' single and fitted.
                    myFitArg(tmpFAIndex).VariableIndices(j) = tmpVAGroupIndex
                    tmpVAGroupIndex = tmpVAGroupIndex + 1
                Next j

            End If

        Next i

    End Sub


    ''' <summary>
    ''' One-to-two layout: the two rate pairs, then Bmax1, Bmax2 and BI, seven names in all. With
    ''' each fitted once, X(4) is Bmax1, X(5) Bmax2 and X(6) BI.
    ''' </summary>
    Private Sub odeGetFA_OT(ByRef myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, ByVal tmpX() As Double, ByVal errX() As Double)
        Dim tmpSearchResult As Boolean, tmpVAvalue As Double, tmpVAerror() As Double, tmpFAIndex As Integer
        ' Seven passes, matching the names in the If chain.
        Dim maxSearchIndex As Integer = 7
        Dim i As Integer, j As Integer, tmpVAGroupIndex As Integer
        Dim tmpSearch() As String

        tmpVAGroupIndex = 0
        ' Each pass resolves one name and then copies its slice of X before the next name is
        ' looked up.
        For i = 0 To maxSearchIndex - 1

            If i = 0 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka1", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 1 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd1", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 2 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka2", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 3 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd2", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 4 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax1", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 5 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax2", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 6 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", tmpVAerror, tmpVAvalue, tmpFAIndex)

            ' All seven names are required, even those that are constant.
            If Not tmpSearchResult Then
                tmpSearch = New String() {"ka1", "kd1", "ka2", "kd2", "Bmax1", "Bmax2", "BI"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, tmpSearch(i))
            End If

            If myFitArg(tmpFAIndex).errorMeasures Is Nothing Then
                ReDim myFitArg(tmpFAIndex).errorMeasures(myFitArg(tmpFAIndex).VariableIndices.Length - 1)
            End If

            ' Constant arguments are skipped after lookup, so a constant Bmax2 puts BI directly
            ' after Bmax1.
            If Not myFitArg(tmpFAIndex).argumentType = FitArgumentType.Constant Then

                For j = 0 To (myFitArg(tmpFAIndex).fitVariable.Length - 1)
                    myFitArg(tmpFAIndex).fitVariable(j) = tmpX(tmpVAGroupIndex)
                    ' errX must be at least as long as tmpX's used part, because both are indexed
                    ' by the same running position.
                    myFitArg(tmpFAIndex).errorMeasures(j) = errX(tmpVAGroupIndex)
                    myFitArg(tmpFAIndex).VariableIndices(j) = tmpVAGroupIndex
                    tmpVAGroupIndex = tmpVAGroupIndex + 1
                Next j

            End If

        Next i

    End Sub

    ''' <summary>
    ''' Looks up the same six names in the same order as odeGetFA_BiVal: ka1, kd1, ka2, kd2, Bmax,
    ''' BI. A single Bmax and BI follow both rate pairs.
    ''' </summary>
    Private Sub odeGetFA_OOMB(ByRef myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, ByVal tmpX() As Double, ByVal errX() As Double)
        Dim tmpSearchResult As Boolean, tmpVAvalue As Double, tmpVAerror() As Double, tmpFAIndex As Integer
        ' Six names, matching the six-entry message array.
        Dim maxSearchIndex As Integer = 6
        Dim i As Integer, j As Integer, tmpVAGroupIndex As Integer
        Dim tmpSearch() As String

        tmpVAGroupIndex = 0
        ' With all arguments single-valued and fitted, passes 0 to 5 fill X(0) to X(5) in turn.
        For i = 0 To maxSearchIndex - 1


            If i = 0 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka1", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 1 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd1", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 2 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka2", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 3 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd2", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 4 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 5 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", tmpVAerror, tmpVAvalue, tmpFAIndex)

            ' Failing on the first missing name means later names are not checked in that call.
            If Not tmpSearchResult Then
                tmpSearch = New String() {"ka1", "kd1", "ka2", "kd2", "Bmax", "BI"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, tmpSearch(i))
            End If

            If myFitArg(tmpFAIndex).errorMeasures Is Nothing Then
                ReDim myFitArg(tmpFAIndex).errorMeasures(myFitArg(tmpFAIndex).VariableIndices.Length - 1)
            End If

            ' Rates that are constant still pass the lookup but shift Bmax and BI forward in X.
            If Not myFitArg(tmpFAIndex).argumentType = FitArgumentType.Constant Then

                For j = 0 To (myFitArg(tmpFAIndex).fitVariable.Length - 1)
                    myFitArg(tmpFAIndex).fitVariable(j) = tmpX(tmpVAGroupIndex)
                    myFitArg(tmpFAIndex).errorMeasures(j) = errX(tmpVAGroupIndex)
                    ' The recorded index is the absolute position in tmpX, not an offset within
                    ' this argument.
                    myFitArg(tmpFAIndex).VariableIndices(j) = tmpVAGroupIndex
                    tmpVAGroupIndex = tmpVAGroupIndex + 1
                Next j

            End If

        Next i

    End Sub

    ''' <summary>
    ''' Reverse one-to-one layout. It starts with conc and puts ka last, after BI, so its positions
    ''' differ from odeGetFA_OneOne even though it shares kd, Bmax and BI. With conc constant and
    ''' the rest single-valued, kd takes X(0), Bmax X(1), BI X(2) and ka X(3).
    ''' </summary>
    Private Sub odeGetFA_RKOO(ByRef myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, ByVal tmpX() As Double, ByVal errX() As Double)
        Dim tmpSearchResult As Boolean, tmpVAvalue As Double, tmpVAerror() As Double, tmpFAIndex As Integer
        ' Five names: conc, kd, Bmax, BI, ka.
        Dim maxSearchIndex As Integer = 5
        Dim i As Integer, j As Integer, tmpVAGroupIndex As Integer
        Dim tmpSearch() As String

        tmpVAGroupIndex = 0
        ' Because ka is resolved last, its entries sit at the tail of the used part of X.
        For i = 0 To maxSearchIndex - 1

            If i = 0 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "conc", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 1 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 2 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 3 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 4 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka", tmpVAerror, tmpVAvalue, tmpFAIndex)

            ' A missing conc is reported even though conc may be held constant, since the lookup
            ' precedes the constant check.
            If Not tmpSearchResult Then
                tmpSearch = New String() {"conc", "kd", "Bmax", "BI", "ka"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, tmpSearch(i))
            End If

            If myFitArg(tmpFAIndex).errorMeasures Is Nothing Then
                ReDim myFitArg(tmpFAIndex).errorMeasures(myFitArg(tmpFAIndex).VariableIndices.Length - 1)
            End If

            ' A fitted conc takes X(0) and pushes every later argument one or more positions
            ' along.
            If Not myFitArg(tmpFAIndex).argumentType = FitArgumentType.Constant Then

                For j = 0 To (myFitArg(tmpFAIndex).fitVariable.Length - 1)
                    myFitArg(tmpFAIndex).fitVariable(j) = tmpX(tmpVAGroupIndex)
                    ' Error and value share a position, so reordering this layout requires
                    ' reordering errX as well.
                    myFitArg(tmpFAIndex).errorMeasures(j) = errX(tmpVAGroupIndex)
                    myFitArg(tmpFAIndex).VariableIndices(j) = tmpVAGroupIndex
                    tmpVAGroupIndex = tmpVAGroupIndex + 1
                Next j

            End If

        Next i

    End Sub

    ''' <summary>
    ''' Reverse one-to-two layout: conc, kd1, Bmax1, kd2, BI, the two ratio keys, then ka1. Bmax2
    ''' and ka2 are not searched by name here. With conc constant and the rest single-valued and
    ''' fitted, X(0) is kd1 and X(6) is ka1.
    ''' </summary>
    Private Sub odeGetFA_RKOT(ByRef myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, ByVal tmpX() As Double, ByVal errX() As Double)
        Dim tmpSearchResult As Boolean, tmpVAvalue As Double, tmpVAerror() As Double, tmpFAIndex As Integer
        ' Eight names, matching the If chain and the message array.
        Dim maxSearchIndex As Integer = 8
        Dim i As Integer, j As Integer, tmpVAGroupIndex As Integer
        Dim tmpSearch() As String

        tmpVAGroupIndex = 0
        ' Passes run in the listed order, so the ratio arguments take the positions between BI and
        ' ka1.
        For i = 0 To maxSearchIndex - 1

            If i = 0 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "conc", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 1 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd1", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 2 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax1", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 3 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd2", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 4 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 5 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_ONETWO_Bmax1OverBmax2, tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 6 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_ONETWO_ka1Overka2, tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 7 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka1", tmpVAerror, tmpVAvalue, tmpFAIndex)

            ' The exception text is read from this array at index i, so its entries are what is
            ' reported for each pass.
            If Not tmpSearchResult Then
                tmpSearch = New String() {"conc", "kd1", "Bmax1", "kd2", "BI", "Bmax1/Bmax2", "ka2/ka1", "ka1"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, tmpSearch(i))
            End If

            If myFitArg(tmpFAIndex).errorMeasures Is Nothing Then
                ReDim myFitArg(tmpFAIndex).errorMeasures(myFitArg(tmpFAIndex).VariableIndices.Length - 1)
            End If

            ' Non-constant ratios take their own X entries just like rates and capacities.
            If Not myFitArg(tmpFAIndex).argumentType = FitArgumentType.Constant Then

                For j = 0 To (myFitArg(tmpFAIndex).fitVariable.Length - 1)
                    myFitArg(tmpFAIndex).fitVariable(j) = tmpX(tmpVAGroupIndex)
                    myFitArg(tmpFAIndex).errorMeasures(j) = errX(tmpVAGroupIndex)
                    ' For a two-entry kd1 after a constant conc, this records 0 and 1.
                    myFitArg(tmpFAIndex).VariableIndices(j) = tmpVAGroupIndex
                    tmpVAGroupIndex = tmpVAGroupIndex + 1
                Next j

            End If

        Next i

    End Sub

    ''' <summary>
    ''' Bivalent layout of six names in the same order as odeGetFA_OOMB, so the two models share
    ''' vector positions for equal entry counts.
    ''' </summary>
    Private Sub odeGetFA_BiVal(ByRef myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, ByVal tmpX() As Double, ByVal errX() As Double)
        Dim tmpSearchResult As Boolean, tmpVAvalue As Double, tmpVAerror() As Double, tmpFAIndex As Integer
        ' Six passes, one for each name in the message array.
        Dim maxSearchIndex As Integer = 6
        Dim i As Integer, j As Integer, tmpVAGroupIndex As Integer
        Dim tmpSearch() As String

        tmpVAGroupIndex = 0
        ' Each name's slice is written before the next name is looked up, so a later failure
        ' leaves earlier slices filled.
        For i = 0 To maxSearchIndex - 1

            If i = 0 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka1", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 1 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd1", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 2 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka2", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 3 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd2", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 4 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 5 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", tmpVAerror, tmpVAvalue, tmpFAIndex)


            ' Stops at the first absent name, whose spelling becomes the exception text.
            If Not tmpSearchResult Then
                tmpSearch = New String() {"ka1", "kd1", "ka2", "kd2", "Bmax", "BI"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, tmpSearch(i))
            End If

            If myFitArg(tmpFAIndex).errorMeasures Is Nothing Then
                ReDim myFitArg(tmpFAIndex).errorMeasures(myFitArg(tmpFAIndex).VariableIndices.Length - 1)
            End If

            ' A constant argument keeps its existing fitVariable values, and its errorMeasures
            ' slots keep whatever ReDim Preserve left in them.
            If Not myFitArg(tmpFAIndex).argumentType = FitArgumentType.Constant Then

                For j = 0 To (myFitArg(tmpFAIndex).fitVariable.Length - 1)
                    myFitArg(tmpFAIndex).fitVariable(j) = tmpX(tmpVAGroupIndex)
                    myFitArg(tmpFAIndex).errorMeasures(j) = errX(tmpVAGroupIndex)
                    ' Position in tmpX that filled this element, for example 5 for a single BI
                    ' after five single fitted arguments.
                    myFitArg(tmpFAIndex).VariableIndices(j) = tmpVAGroupIndex
                    tmpVAGroupIndex = tmpVAGroupIndex + 1
                Next j

            End If

        Next i

    End Sub


    ''' <summary>
    ''' Dissociation-only layout with just two names, Bzero then kd. Association rates and Bmax are
    ''' not looked up, so an argument list without them still converts. If both are fitted single
    ''' values, X(0) is Bzero and X(1) is kd.
    ''' </summary>
    Private Sub odeGetFA_OneOneDiss(ByRef myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, ByVal tmpX() As Double, ByVal errX() As Double)
        Dim tmpSearchResult As Boolean, tmpVAvalue As Double, tmpVAerror() As Double, tmpFAIndex As Integer
        ' Two names, matching the two-entry message array.
        Dim maxSearchIndex As Integer = 2
        Dim i As Integer, j As Integer, tmpVAGroupIndex As Integer
        Dim tmpSearch() As String

        tmpVAGroupIndex = 0
        ' A fitted Bzero with two entries would place kd at X(2).
        For i = 0 To maxSearchIndex - 1

            If i = 0 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_ONEONE_DISSONLY_Bzero, tmpVAerror, tmpVAvalue, tmpFAIndex)
            If i = 1 Then tmpSearchResult = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd", tmpVAerror, tmpVAvalue, tmpFAIndex)

            ' Either name missing stops the conversion, and the message gives the missing key.
            If Not tmpSearchResult Then
                tmpSearch = New String() {FITARG_KIN_ONEONE_DISSONLY_Bzero, "kd"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, tmpSearch(i))
            End If

            If myFitArg(tmpFAIndex).errorMeasures Is Nothing Then
                ReDim myFitArg(tmpFAIndex).errorMeasures(myFitArg(tmpFAIndex).VariableIndices.Length - 1)
            End If

            ' If Bzero is constant, kd takes X(0).
            If Not myFitArg(tmpFAIndex).argumentType = FitArgumentType.Constant Then

                For j = 0 To (myFitArg(tmpFAIndex).fitVariable.Length - 1)
                    myFitArg(tmpFAIndex).fitVariable(j) = tmpX(tmpVAGroupIndex)
                    myFitArg(tmpFAIndex).errorMeasures(j) = errX(tmpVAGroupIndex)
                    ' Records the absolute position in tmpX for this element.
                    myFitArg(tmpFAIndex).VariableIndices(j) = tmpVAGroupIndex
                    tmpVAGroupIndex = tmpVAGroupIndex + 1
                Next j

            End If

        Next i

    End Sub


End Class
