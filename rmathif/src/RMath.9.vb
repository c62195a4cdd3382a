Imports rmathmc
Partial Public Class RMath
#Region "  INITIALIZE ODE's "
    ''' <summary>
    ''' Prepares the solver for the eight-parameter model and evaluates it once. It builds a flat
    ''' table of values, one contiguous block per parameter, and maps every curve to slots in that
    ''' table. It then copies the non-Constant values into _bestX and calls odeSolveOnce. Curves go
    ''' in uncompressed together with their second concentration series c2. A missing argument
    ''' raises RMathException with the parameter name, and any solver failure is wrapped in the same
    ''' exception type.
    ''' </summary>
    Private Sub odePrepKineticsCMP(ByVal myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, Optional ByVal allowCompress As Boolean = True)
        'Kinetic params:
        '     ka1, kd1, ka2, kd2, s1, s2, Bmax, BI

        Dim myParFoundOK As Boolean 'did the search find the argument in the FitArgument array?
        Dim myIndex As Integer 'will contain the array index of the (FitArgument) of the paramater
        Dim myDefaultValue As Double 'will contain the default value (default branch in FitArgument)
        Dim myValue() As Double 'will contain the values for the parameter (one for each curve)
        Dim arrIndex As Integer 'the current index in the ODE initParameter array
        Dim i As Integer 'just an index
        ' The position of each parameter is fixed in several places at once: the value of i
        ' written into paramIDs, the name list in the error branch, the BI check at i = 7 and the
        ' argument order of setForLastCrv. Reordering one means reordering all of them.
        Dim numParams As Integer = 8
        ' Sized for the worst case, in which every parameter has one value per curve; 3 curves
        ' give 8 * 3 = 24 slots. The ReDim Preserve step below trims it to the slots actually
        ' used.
        Dim paramValues(numParams * myCurveArrayList.Count - 1) As Double
        ' Holds the parameter number (0 to 7) of each slot. Blocks are appended in parameter
        ' order, so the first slot carrying a given number is the start of that parameter's block.
        Dim paramIDs(numParams * myCurveArrayList.Count - 1) As Double  'keeps allocation of specific param
        Dim fitArgType(numParams * myCurveArrayList.Count - 1) As FitArgument.FitArgumentType
        Dim defaultValues(numParams * myCurveArrayList.Count - 1) As Double
        ' Maps each fit-vector position to a slot in paramValues. Only non-Constant slots are
        ' listed, so arrIndex ends as the number of fitted variables.
        Dim initParamArrayIndex(numParams * myCurveArrayList.Count - 1) As Integer
        Dim allowNeg(numParams * myCurveArrayList.Count - 1) As Boolean

        '1. interprete myFitArg() as the relate "myFitArg" subSet[i] values + initial guesses

        arrIndex = 0
        Dim varCounter As Integer = 0
        ' Cleared here so that only this call's BI argument can set it.
        _allowNegBI = False

        ' Step 1 appends one block per parameter. The curve allocation in step 2 assumes each
        ' block holds one value for Global, one value per subset for PerSet, and one value per
        ' curve for Local or Constant.
        For i = 0 To numParams - 1
            '    ka1, kd1, ka2, kd2, s1, s2, Bmax, BI
            'FindArgument sets myValue(), myDefaultValue, myIndex
            If i = 0 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka1", myValue, myDefaultValue, myIndex)
            If i = 1 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd1", myValue, myDefaultValue, myIndex)
            If i = 2 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka2", myValue, myDefaultValue, myIndex)
            If i = 3 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd2", myValue, myDefaultValue, myIndex)
            If i = 4 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_CMP_s1, myValue, myDefaultValue, myIndex)
            If i = 5 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_CMP_s2, myValue, myDefaultValue, myIndex)
            If i = 6 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", myValue, myDefaultValue, myIndex)
            If i = 7 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", myValue, myDefaultValue, myIndex)


            If myParFoundOK = False Then 'could not find a fitArgument for the current parameter
                ' The names must stay in the same order as the lookups above, because s(i) reports
                ' the parameter that failed.
                Dim s() As String = {"ka1", "kd1", "ka2", "kd2", FITARG_KIN_CMP_s1, FITARG_KIN_CMP_s2, "Bmax", "BI"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, s(i))
            Else
                ' BI is parameter 7 in this model.
                If i = 7 And myFitArg(myIndex).allowNegative = True Then _allowNegBI = True
                For valIdx As Integer = 0 To myValue.Length - 1
                    'now allocate the paramValue in the ODE setup
                    paramValues(varCounter) = myValue(valIdx)
                    paramIDs(varCounter) = i
                    defaultValues(varCounter) = myDefaultValue
                    ' Every value in a block takes the argumentType and allowNegative of the
                    ' single argument found. A parameter therefore cannot mix fit types across
                    ' curves.
                    fitArgType(varCounter) = myFitArg(myIndex).argumentType
                    allowNeg(varCounter) = myFitArg(myIndex).allowNegative
                    'the ODE Engine uses only the global or per set parameters in the 
                    'fitting parameter vector "x"
                    If fitArgType(varCounter) <> FitArgument.FitArgumentType.Constant Then
                        ' Constant slots stay in paramValues but never enter the fit vector.
                        ' Example: ka1 Global in slot 0 and kd1 Constant over 3 curves in slots 1
                        ' to 3 give initParamArrayIndex a first entry of 0, and slots 1 to 3 are
                        ' skipped.
                        initParamArrayIndex(arrIndex) = varCounter
                        arrIndex = arrIndex + 1
                    End If
                    varCounter = varCounter + 1
                Next
            End If
        Next
        ' Trims every table to its used length. If all values are Constant, arrIndex is 0 and
        ' initParamArrayIndex becomes an empty array, so nothing is fitted.
        ReDim Preserve paramValues(varCounter - 1)
        ReDim Preserve paramIDs(varCounter - 1)
        ReDim Preserve fitArgType(varCounter - 1)
        ReDim Preserve defaultValues(varCounter - 1)
        ReDim Preserve initParamArrayIndex(arrIndex - 1)
        ReDim Preserve allowNeg(varCounter - 1)


        '2. Loop through all the curves,
        '   to allocate the x corresponding to the right ODE parameter (ka1, kd1...)

        Dim thisCurve As CurveXYC
        ' Slot in paramValues for each of the eight parameters of the current curve. It is
        ' overwritten for every curve before being handed to the solver.
        Dim allocatedParam(numParams - 1) As Integer
        Dim kFront As Integer, j As Integer, k As Integer
        Dim curveSubSetIDindex As Integer
        For k = 0 To myCurveArrayList.Count - 1   'loop through all curves
            thisCurve = CType(myCurveArrayList(k), CurveXYC)
            ' Offset of this curve inside PerSet blocks, taken from the position of its subset ID
            ' in _subSetIDvector.
            curveSubSetIDindex = Array.LastIndexOf(_subSetIDvector, thisCurve.subSetID)
            '------------
            'we have to allocate, first PerCurve params, second PerSubSet, Third Global
            '------------
            For i = 0 To numParams - 1
                'Find the next "ODE parameter" of this type
                'i is the ODE param at question here
                kFront = 0
                ' Linear search for the first slot of parameter i. This finds the start of its
                ' block only because step 1 appended the blocks in parameter order.
                For j = 0 To paramValues.Length - 1
                    If paramIDs(j) = i Then Exit For
                    kFront = kFront + 1
                Next
                'Now kFront is the index into paramValues()
10001:          Select Case fitArgType(kFront)
                    ' Take 3 curves in 2 subsets, with ka1 Global in slot 0, kd1 PerSet in slots 1
                    ' and 2, and ka2 Local in slots 3 to 5. Curve k = 2 in the second subset gets
                    ' ka1 -> 0, kd1 -> 1 + 1 = 2 and ka2 -> 3 + 2 = 5. Constant is offset by k,
                    ' like Local.
                    Case FitArgument.FitArgumentType.Local, FitArgument.FitArgumentType.Constant
                        allocatedParam(i) = kFront + k
                    Case FitArgument.FitArgumentType.Global
                        allocatedParam(i) = kFront
                    Case FitArgument.FitArgumentType.PerSet
                        allocatedParam(i) = kFront + curveSubSetIDindex
                End Select
            Next i
            ' Opens a new solver curve. addToLastCrv and setForLastCrv act on the most recently
            ' added curve, so this call must come first.
            _odeS.addCrv()
            ' Passes both concentration series, c and c2, and gives the length of c as the point
            ' count.
            _odeS.addToLastCrv(thisCurve.x, thisCurve.y, thisCurve.c, thisCurve.c2, thisCurve.c.Length)
            ' These indices point into the full paramValues table, Constant slots included, and
            ' not into _bestX.
            _odeS.setForLastCrv(allocatedParam(0), allocatedParam(1), allocatedParam(2), allocatedParam(3), _
                                    allocatedParam(4), allocatedParam(5), allocatedParam(6), allocatedParam(7))
        Next k
        ' Gathers the starting values, defaults and sign flags of the fitted variables in
        ' fit-vector order. The three fields must already be at least initParamArrayIndex.Length
        ' long.
        For k = 0 To initParamArrayIndex.Length - 1
            _bestX(k) = paramValues(initParamArrayIndex(k))
            _scaleX(k) = defaultValues(initParamArrayIndex(k))
            _allowNeg(k) = allowNeg(initParamArrayIndex(k))
        Next
        '3. and 4. perform iterations and solveODE
        _odeS.setInitParam(paramValues, defaultValues, paramValues.Length, initParamArrayIndex, allowNeg, initParamArrayIndex.Length)
        ' Integration settings are set after the parameters and curves and before the single
        ' solve, in this order in all four routines. Each model passes its own values.
        _odeS.setIntegrationProperties(7, 0.000000001, 15.0, 0.0001) 'integration method
        Try
            ' Only one evaluation happens here; no iteration changes _bestX in this routine.
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
        Catch ex As Exception
            ' Any solver exception is rethrown as FailedToInterpretArgument with the original
            ' exception as its inner exception. Callers therefore see a single exception type.
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same scheme as odePrepKineticsCMP, with four parameters: ka, kd, Bmax and BI. Curves go in
    ''' uncompressed with c2, and setForLastCrv receives four slot indices. The first integration
    ''' setting differs from the other models.
    ''' </summary>
    Private Sub odePrepKineticsSelfCMP(ByVal myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, Optional ByVal allowCompress As Boolean = True)
        'Kinetic params:
        '     ka, kd, Bmax, BI

        Dim myParFoundOK As Boolean 'did the search find the argument in the FitArgument array?
        Dim myIndex As Integer 'will contain the array index of the (FitArgument) of the paramater
        Dim myDefaultValue As Double 'will contain the default value (default branch in FitArgument)
        Dim myValue() As Double 'will contain the values for the parameter (one for each curve)
        Dim arrIndex As Integer 'the current index in the ODE initParameter array
        Dim i As Integer 'just an index

        ' This order must match the name list in the error branch, the BI check at i = 3 and the
        ' argument order of setForLastCrv.
        Dim numParams As Integer = 4
        ' Worst case is four slots per curve; the table is trimmed after step 1.
        Dim paramValues(numParams * myCurveArrayList.Count - 1) As Double
        Dim paramIDs(numParams * myCurveArrayList.Count - 1) As Double  'keeps allocation of specific param
        Dim fitArgType(numParams * myCurveArrayList.Count - 1) As FitArgument.FitArgumentType
        Dim defaultValues(numParams * myCurveArrayList.Count - 1) As Double
        Dim initParamArrayIndex(numParams * myCurveArrayList.Count - 1) As Integer
        Dim allowNeg(numParams * myCurveArrayList.Count - 1) As Boolean

        '1. interprete myFitArg() as the relate "myFitArg" subSet[i] values + initial guesses

        arrIndex = 0
        Dim varCounter As Integer = 0
        ' Cleared so that only this call's BI argument decides the flag.
        _allowNegBI = False

        ' Step 1 gives each parameter its block, in the same order as the name list used for the
        ' error.
        For i = 0 To numParams - 1
            If i = 0 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka", myValue, myDefaultValue, myIndex)
            If i = 1 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd", myValue, myDefaultValue, myIndex)
            If i = 2 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", myValue, myDefaultValue, myIndex)
            If i = 3 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", myValue, myDefaultValue, myIndex)
            If myParFoundOK = False Then 'could not find a fitArgument for the current parameter
                Dim s() As String = {"ka", "kd", "Bmax", "BI"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, s(i))
            Else
                ' BI is parameter 3 in this model.
                If i = 3 And myFitArg(myIndex).allowNegative = True Then _allowNegBI = True
                For valIdx As Integer = 0 To myValue.Length - 1
                    'now allocate the paramValue in the ODE setup
                    paramValues(varCounter) = myValue(valIdx)
                    ' The block start for parameter i is later found by searching this table, so
                    ' blocks must stay contiguous and in parameter order.
                    paramIDs(varCounter) = i
                    defaultValues(varCounter) = myDefaultValue
                    fitArgType(varCounter) = myFitArg(myIndex).argumentType
                    allowNeg(varCounter) = myFitArg(myIndex).allowNegative
                    'the ODE Engine uses only the global or per set parameters in the 
                    'fitting parameter vector "x"
                    If fitArgType(varCounter) <> FitArgument.FitArgumentType.Constant Then
                        ' Constant slots are left out of the fit vector but stay in paramValues.
                        initParamArrayIndex(arrIndex) = varCounter
                        arrIndex = arrIndex + 1
                    End If
                    varCounter = varCounter + 1
                Next
            End If
        Next

        ReDim Preserve paramValues(varCounter - 1)
        ReDim Preserve paramIDs(varCounter - 1)
        ReDim Preserve fitArgType(varCounter - 1)
        ReDim Preserve defaultValues(varCounter - 1)
        ' Becomes an empty array when every value is Constant.
        ReDim Preserve initParamArrayIndex(arrIndex - 1)
        ReDim Preserve allowNeg(varCounter - 1)


        '2. Loop through all the curves,
        '   to allocate the x corresponding to the right ODE parameter (ka, kd...)

        Dim thisCurve As CurveXYC
        Dim allocatedParam(numParams - 1) As Integer
        Dim kFront As Integer, j As Integer, k As Integer
        Dim curveSubSetIDindex As Integer

        For k = 0 To myCurveArrayList.Count - 1   'loop through all curves
            thisCurve = CType(myCurveArrayList(k), CurveXYC)
            ' Offset into PerSet blocks for this curve.
            curveSubSetIDindex = Array.LastIndexOf(_subSetIDvector, thisCurve.subSetID)
            '------------
            'we have to allocate, first PerCurve params, second PerSubSet, Third Global
            '------------
            For i = 0 To numParams - 1
                'Find the next "ODE parameter" of this type
                'i is the ODE param at question here
                kFront = 0
                ' Finds the first slot of parameter i, which is the start of its block.
                For j = 0 To paramValues.Length - 1
                    If paramIDs(j) = i Then Exit For
                    kFront = kFront + 1
                Next
                'Now kFront is the index into paramValues()
10001:          Select Case fitArgType(kFront)
                    ' Take 2 curves in one subset, with ka Local in slots 0 and 1 and kd Global in
                    ' slot 2. Curve k = 1 gets ka -> 0 + 1 = 1 and kd -> 2.
                    Case FitArgument.FitArgumentType.Local, FitArgument.FitArgumentType.Constant
                        allocatedParam(i) = kFront + k
                    Case FitArgument.FitArgumentType.Global
                        allocatedParam(i) = kFront
                    Case FitArgument.FitArgumentType.PerSet
                        allocatedParam(i) = kFront + curveSubSetIDindex
                End Select
            Next i
            ' Must precede the two calls below, which act on the last curve added.
            _odeS.addCrv()
            _odeS.addToLastCrv(thisCurve.x, thisCurve.y, thisCurve.c, thisCurve.c2, thisCurve.c.Length)
            ' Four slot indices, given in the parameter order ka, kd, Bmax, BI.
            _odeS.setForLastCrv(allocatedParam(0), allocatedParam(1), allocatedParam(2), allocatedParam(3))
        Next k

        ' Copies the fitted variables in fit-vector order; the three fields must be large enough
        ' beforehand.
        For k = 0 To initParamArrayIndex.Length - 1
            _bestX(k) = paramValues(initParamArrayIndex(k))
            _scaleX(k) = defaultValues(initParamArrayIndex(k))
            _allowNeg(k) = allowNeg(initParamArrayIndex(k))
        Next


        '3. and 4. perform iterations and solveODE
        _odeS.setInitParam(paramValues, defaultValues, paramValues.Length, initParamArrayIndex, allowNeg, initParamArrayIndex.Length)
        ' Same call order as in the other models, with this model's own settings.
        _odeS.setIntegrationProperties(14, 0.000000001, 15.0, 0.0001) 'integration method
        Try
            ' Single evaluation at the starting vector.
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
        Catch ex As Exception
            ' Solver errors are wrapped in RMathException with the original exception as the inner
            ' exception.
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Prepares the six-parameter bivalent model the same way as odePrepKineticsCMP. Unlike that
    ''' routine, it passes no c2 series. When allowCompress is True, it sends any curve of more than
    ''' 100 points both in full and in compressed form.
    ''' </summary>
    Private Sub odePrepKineticsBiVal(ByVal myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, Optional ByVal allowCompress As Boolean = True)
        'Kinetic params:
        '     ka1, kd1, ka2, kd2, Bmax, BI

        Dim myParFoundOK As Boolean 'did the search find the argument in the FitArgument array?
        Dim myIndex As Integer 'will contain the array index of the (FitArgument) of the paramater
        Dim myDefaultValue As Double 'will contain the default value (default branch in FitArgument)
        Dim myValue() As Double 'will contain the values for the parameter (one for each curve)
        Dim arrIndex As Integer 'the current index in the ODE initParameter array
        Dim i As Integer 'just an index

        ' The order ka1, kd1, ka2, kd2, Bmax, BI must match the error list, the BI check at i = 5
        ' and setForLastCrvBivalOOMB.
        Dim numParams As Integer = 6
        Dim paramValues(numParams * myCurveArrayList.Count - 1) As Double
        Dim paramIDs(numParams * myCurveArrayList.Count - 1) As Double  'keeps allocation of specific param
        Dim fitArgType(numParams * myCurveArrayList.Count - 1) As FitArgument.FitArgumentType
        Dim defaultValues(numParams * myCurveArrayList.Count - 1) As Double
        Dim initParamArrayIndex(numParams * myCurveArrayList.Count - 1) As Integer
        Dim allowNeg(numParams * myCurveArrayList.Count - 1) As Boolean

        '1. interprete myFitArg() as the relate "myFitArg" subSet[i] values + initial guesses

        arrIndex = 0
        Dim varCounter As Integer = 0
        ' Cleared so that an earlier model's BI setting does not leak into this one.
        _allowNegBI = False

        For i = 0 To numParams - 1
            If i = 0 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka1", myValue, myDefaultValue, myIndex)
            If i = 1 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd1", myValue, myDefaultValue, myIndex)
            If i = 2 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka2", myValue, myDefaultValue, myIndex)
            If i = 3 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd2", myValue, myDefaultValue, myIndex)
            If i = 4 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", myValue, myDefaultValue, myIndex)
            If i = 5 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", myValue, myDefaultValue, myIndex)


            If myParFoundOK = False Then 'could not find a fitArgument for the current parameter
                Dim s() As String = {"ka1", "kd1", "ka2", "kd2", "Bmax", "BI"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, s(i))
            Else
                ' BI is parameter 5 here.
                If i = 5 And myFitArg(myIndex).allowNegative = True Then _allowNegBI = True
                For valIdx As Integer = 0 To myValue.Length - 1
                    'now allocate the paramValue in the ODE setup
                    paramValues(varCounter) = myValue(valIdx)
                    paramIDs(varCounter) = i
                    defaultValues(varCounter) = myDefaultValue
                    fitArgType(varCounter) = myFitArg(myIndex).argumentType
                    allowNeg(varCounter) = myFitArg(myIndex).allowNegative
                    'the ODE Engine uses only the global or per set parameters in the 
                    'fitting parameter vector "x"
                    If fitArgType(varCounter) <> FitArgument.FitArgumentType.Constant Then
                        ' Only non-Constant slots are recorded for the fit vector.
                        initParamArrayIndex(arrIndex) = varCounter
                        arrIndex = arrIndex + 1
                    End If
                    varCounter = varCounter + 1
                Next
            End If
        Next

        ReDim Preserve paramValues(varCounter - 1)
        ReDim Preserve paramIDs(varCounter - 1)
        ReDim Preserve fitArgType(varCounter - 1)
        ReDim Preserve defaultValues(varCounter - 1)
        ' An empty array results if every value is Constant.
        ReDim Preserve initParamArrayIndex(arrIndex - 1)
        ReDim Preserve allowNeg(varCounter - 1)


        '2. Loop through all the curves,
        '   to allocate the x corresponding to the right ODE parameter (ka1, kd1...)

        Dim thisCurve As CurveXYC
        Dim allocatedParam(numParams - 1) As Integer
        Dim kFront As Integer, j As Integer, k As Integer
        Dim curveSubSetIDindex As Integer
        ' Filled by CurveCompression for long curves; they are used only inside the compression
        ' branch.
        Dim tempX(), tempY(), tempC() As Double

        For k = 0 To myCurveArrayList.Count - 1   'loop through all curves
            thisCurve = CType(myCurveArrayList(k), CurveXYC)
            ' Position of the curve's subset, used as the PerSet offset.
            curveSubSetIDindex = Array.LastIndexOf(_subSetIDvector, thisCurve.subSetID)
            '------------
            'we have to allocate, first PerCurve params, second PerSubSet, Third Global
            '------------
            For i = 0 To numParams - 1
                'Find the next "ODE parameter" of this type
                'i is the ODE param at question here
                kFront = 0
                ' Block start of parameter i; this relies on step 1 appending the blocks in order.
                For j = 0 To paramValues.Length - 1
                    If paramIDs(j) = i Then Exit For
                    kFront = kFront + 1
                Next
                'Now kFront is the index into paramValues()
10001:          Select Case fitArgType(kFront)
                    ' Local and Constant values are offset by the curve index, PerSet by the
                    ' subset position, and Global not at all.
                    Case FitArgument.FitArgumentType.Local, FitArgument.FitArgumentType.Constant
                        allocatedParam(i) = kFront + k
                    Case FitArgument.FitArgumentType.Global
                        allocatedParam(i) = kFront
                    Case FitArgument.FitArgumentType.PerSet
                        allocatedParam(i) = kFront + curveSubSetIDindex
                End Select
            Next i
            ' Opens the curve that the following data calls and setForLastCrvBivalOOMB act on.
            _odeS.addCrv()
            ' Compression applies only to curves with more than 100 points and only when
            ' allowCompress is True. Shorter curves, or all curves when the flag is False, go in
            ' as they are.
            If thisCurve.x.Length > 100 And allowCompress Then
                'compress the data for the ODE
                CurveCompression(thisCurve, tempX, tempY, tempC)
                ' The full data go in through addFDToLastCrv and the compressed arrays through
                ' addToLastCrv, both on the same curve. The compressed point count is
                ' tempX.Length, not the original length.
                _odeS.addFDToLastCrv(thisCurve.x, thisCurve.y, thisCurve.c, thisCurve.c.Length)
                _odeS.addToLastCrv(tempX, tempY, tempC, tempX.Length)
            Else
                'do not compress the data for the ODE
                _odeS.addToLastCrv(thisCurve.x, thisCurve.y, thisCurve.c, thisCurve.c.Length)
            End If
            ' Six slot indices into the full paramValues table, in parameter order.
            _odeS.setForLastCrvBivalOOMB(allocatedParam(0), allocatedParam(1), allocatedParam(2), allocatedParam(3), allocatedParam(4), allocatedParam(5))
        Next k

        ' Copies the fitted variables' starting values, defaults and sign flags into the
        ' preallocated fields.
        For k = 0 To initParamArrayIndex.Length - 1
            _bestX(k) = paramValues(initParamArrayIndex(k))
            _scaleX(k) = defaultValues(initParamArrayIndex(k))
            _allowNeg(k) = allowNeg(initParamArrayIndex(k))
        Next


        '3. and 4. perform iterations and solveODE
        _odeS.setInitParam(paramValues, defaultValues, paramValues.Length, initParamArrayIndex, allowNeg, initParamArrayIndex.Length)
        ' This model's integration settings, set after the parameters and curves and before the
        ' solve.
        _odeS.setIntegrationProperties(10, 0.00000001, 15.0, 0.0001) 'integration method
        Try
            ' Single evaluation that stores the starting sum of squares.
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
        Catch ex As Exception
            ' The solver exception is kept as the inner exception of the RMathException.
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Prepares the seven-parameter two-target model, which has separate Bmax1 and Bmax2. It maps
    ''' the parameters exactly as odePrepKineticsCMP does and compresses long curves as
    ''' odePrepKineticsBiVal does. The curve slots are handed to setForLastCrvOT.
    ''' </summary>
    Private Sub odePrepKineticsOT(ByVal myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, Optional ByVal allowCompress As Boolean = True)
        'Kinetic params:
        '     ka1, kd1, ka2, kd2, Bmax1, Bmax2, BI

        Dim myParFoundOK As Boolean 'did the search find the argument in the FitArgument array?
        Dim myIndex As Integer 'will contain the array index of the (FitArgument) of the paramater
        Dim myDefaultValue As Double 'will contain the default value (default branch in FitArgument)
        Dim myValue() As Double 'will contain the values for the parameter (one for each curve)
        Dim arrIndex As Integer 'the current index in the ODE initParameter array
        Dim i As Integer 'just an index

        ' The order ka1, kd1, ka2, kd2, Bmax1, Bmax2, BI must match the error list, the BI check
        ' at i = 6 and setForLastCrvOT.
        Dim numParams As Integer = 7
        Dim paramValues(numParams * myCurveArrayList.Count - 1) As Double
        Dim paramIDs(numParams * myCurveArrayList.Count - 1) As Double  'keeps allocation of specific param
        Dim fitArgType(numParams * myCurveArrayList.Count - 1) As FitArgument.FitArgumentType
        Dim defaultValues(numParams * myCurveArrayList.Count - 1) As Double
        Dim initParamArrayIndex(numParams * myCurveArrayList.Count - 1) As Integer
        Dim allowNeg(numParams * myCurveArrayList.Count - 1) As Boolean

        '1. interprete myFitArg() as the relate "myFitArg" subSet[i] values + initial guesses

        arrIndex = 0
        Dim varCounter As Integer = 0
        ' Cleared before lookup so that only this model's BI argument can set it.
        _allowNegBI = False

        ' Step 1 builds the blocks; a missing name throws before any curve is added to the solver.
        For i = 0 To numParams - 1
            If i = 0 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka1", myValue, myDefaultValue, myIndex)
            If i = 1 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd1", myValue, myDefaultValue, myIndex)
            If i = 2 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka2", myValue, myDefaultValue, myIndex)
            If i = 3 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd2", myValue, myDefaultValue, myIndex)
            If i = 4 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax1", myValue, myDefaultValue, myIndex)
            If i = 5 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax2", myValue, myDefaultValue, myIndex)
            If i = 6 Then myParFoundOK = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", myValue, myDefaultValue, myIndex)

            If myParFoundOK = False Then 'could not find a fitArgument for the current parameter
                Dim s() As String = {"ka1", "kd1", "ka2", "kd2", "Bmax1", "Bmax2", "BI"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, s(i))
            Else
                ' BI is parameter 6 in this model.
                If i = 6 And myFitArg(myIndex).allowNegative = True Then _allowNegBI = True
                For valIdx As Integer = 0 To myValue.Length - 1
                    'now allocate the paramValue in the ODE setup
                    paramValues(varCounter) = myValue(valIdx)
                    paramIDs(varCounter) = i
                    defaultValues(varCounter) = myDefaultValue
                    fitArgType(varCounter) = myFitArg(myIndex).argumentType
                    ' All values in the block share one allowNegative flag.
                    allowNeg(varCounter) = myFitArg(myIndex).allowNegative
                    'the ODE Engine uses only the global or per set parameters in the 
                    'fitting parameter vector "x"
                    If fitArgType(varCounter) <> FitArgument.FitArgumentType.Constant Then
                        ' Records the slot as a fitted variable unless it is Constant.
                        initParamArrayIndex(arrIndex) = varCounter
                        arrIndex = arrIndex + 1
                    End If
                    varCounter = varCounter + 1
                Next
            End If
        Next

        ReDim Preserve paramValues(varCounter - 1)
        ReDim Preserve paramIDs(varCounter - 1)
        ReDim Preserve fitArgType(varCounter - 1)
        ReDim Preserve defaultValues(varCounter - 1)
        ' Empty when nothing is fitted; the copy loop below then does nothing.
        ReDim Preserve initParamArrayIndex(arrIndex - 1)
        ReDim Preserve allowNeg(varCounter - 1)


        '2. Loop through all the curves,
        '   to allocate the x corresponding to the right ODE parameter (ka1, kd1...)

        Dim thisCurve As CurveXYC
        Dim allocatedParam(numParams - 1) As Integer
        Dim kFront As Integer, j As Integer, k As Integer
        Dim curveSubSetIDindex As Integer
        Dim tempX(), tempY(), tempC() As Double

        For k = 0 To myCurveArrayList.Count - 1   'loop through all curves
            thisCurve = CType(myCurveArrayList(k), CurveXYC)
            ' Subset position of this curve, used for PerSet slots.
            curveSubSetIDindex = Array.LastIndexOf(_subSetIDvector, thisCurve.subSetID)
            '------------
            'we have to allocate, first PerCurve params, second PerSubSet, Third Global
            '------------
            For i = 0 To numParams - 1
                'Find the next "ODE parameter" of this type
                'i is the ODE param at question here
                kFront = 0
                ' Returns the first slot holding parameter i, which is the start of its block.
                For j = 0 To paramValues.Length - 1
                    If paramIDs(j) = i Then Exit For
                    kFront = kFront + 1
                Next
                'Now kFront is the index into paramValues()
10001:          Select Case fitArgType(kFront)
                    ' Take 2 curves in 2 subsets, with Bmax1 PerSet starting at slot 4. The curve
                    ' in the second subset gets 4 + 1 = 5.
                    Case FitArgument.FitArgumentType.Local, FitArgument.FitArgumentType.Constant
                        allocatedParam(i) = kFront + k
                    Case FitArgument.FitArgumentType.Global
                        allocatedParam(i) = kFront
                    Case FitArgument.FitArgumentType.PerSet
                        allocatedParam(i) = kFront + curveSubSetIDindex
                End Select
            Next i
            _odeS.addCrv()
            ' Same threshold and flag as the bivalent model.
            If thisCurve.x.Length > 100 And allowCompress Then
                'compress the data for the ODE
                CurveCompression(thisCurve, tempX, tempY, tempC)
                ' Full and compressed data both go to the curve just added, the compressed part
                ' with its own length tempX.Length.
                _odeS.addFDToLastCrv(thisCurve.x, thisCurve.y, thisCurve.c, thisCurve.c.Length)
                _odeS.addToLastCrv(tempX, tempY, tempC, tempX.Length)
            Else
                'do not compress the data for the ODE
                _odeS.addToLastCrv(thisCurve.x, thisCurve.y, thisCurve.c, thisCurve.c.Length)
            End If

            ' Seven slot indices, in parameter order, into the full paramValues table.
            _odeS.setForLastCrvOT(allocatedParam(0), allocatedParam(1), allocatedParam(2), allocatedParam(3), allocatedParam(4), allocatedParam(5), allocatedParam(6))
        Next k

        ' Fills the preallocated fit fields in fit-vector order.
        For k = 0 To initParamArrayIndex.Length - 1
            _bestX(k) = paramValues(initParamArrayIndex(k))
            _scaleX(k) = defaultValues(initParamArrayIndex(k))
            _allowNeg(k) = allowNeg(initParamArrayIndex(k))
        Next


        '3. and 4. perform iterations and solveODE

        _odeS.setInitParam(paramValues, defaultValues, paramValues.Length, initParamArrayIndex, allowNeg, initParamArrayIndex.Length)
        ' Both the first and the last integration settings differ from the other models.
        _odeS.setIntegrationProperties(11, 0.000000001, 15.0, 0.00001) 'integration method
        Try
            ' Stores the sum of squares for the starting vector.
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
        Catch ex As Exception
            ' Wraps solver failures in the same exception type as a missing argument.
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, ex)
        End Try
    End Sub
#End Region
End Class
