Imports System.Math
Imports System.Runtime.InteropServices
Imports rmathmc

Partial Public Class RMath
    'Fitting

    ''' <summary>
    ''' Passed in the third position of setIntegrationProperties by odePrepKineticsDP, where the
    ''' other models pass 3.
    ''' </summary>
    Private Const DERFRACSTEP_INCFAC As Double = 30

    ''' <summary>
    ''' Gathers ka, kd, kt, Bmax and BI into one flat slot vector and works out, for every curve,
    ''' the slot of each of its five parameters. It loads the curves into _odeS, compressing them
    ''' when allowed, and evaluates once. A missing argument or a solver error ends in
    ''' RMathException. _bestX, _scaleX and _allowNeg are written but not resized.
    ''' </summary>
    Private Sub odePrepKineticsDL(ByVal myFitArg As FitArgument(), ByVal myCurveArrayList As ArrayList, Optional ByVal allowCompress As Boolean = True)

        ' The position of a parameter in this fixed order (0 to 4) is the id stored in tmpidVector
        ' and its position in the setForLastCrv call.
        Const nrKineticParam As Integer = 5

        Dim tmpIdx As Integer
        Dim tmpFound As Boolean
        Dim tmpFitArgIndex As Integer
        Dim tmpArg As Integer
        Dim tmpargColl() As Double
        Dim tmpCopyCounter As Integer
        Dim i As Integer
        Dim tmpArgange As Integer
        Dim tmpTempIndex As Integer
        Dim tmpidVector() As Double
        Dim tmpParamTypeVector() As FitArgument.FitArgumentType
        Dim tmpidxVector() As Integer
        Dim tmpmapidxVector() As Integer
        Dim j As Integer
        Dim tmpTempArr() As Double
        Dim tmpTempScalar As Double
        Dim tmpScaleVariable() As Double
        Dim tmpAllowNeg() As Boolean

        Dim tmpX() As Double
        Dim tmpf() As Double
        Dim tmpfd() As Double
        Dim tmpCrv As CurveXYC

        ' The sizing assumes no argument yields more values than there are curves. All these
        ' arrays are trimmed to the filled length after the gathering loop.
        ReDim tmpargColl((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpidVector((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpParamTypeVector((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpScaleVariable((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpmapidxVector((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpAllowNeg((nrKineticParam * myCurveArrayList.Count) - 1)
        ' Reused for each curve: holds the flat slot of each of the five parameters for that
        ' curve.
        ReDim tmpidxVector(nrKineticParam - 1)
        tmpTempIndex = 0
        tmpCopyCounter = 0
        ' Reset before the lookups, because only a BI argument that allows negatives sets it
        ' again.
        _allowNegBI = False
        ' Each pass looks up one named argument, and its values fill one contiguous block of
        ' slots. The blocks therefore appear in the order ka, kd, kt, Bmax, BI.
        For tmpArgange = 0 To nrKineticParam - 1

            If (tmpArgange = 0) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka", tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If

            If (tmpArgange = 1) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd", tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If

            If (tmpArgange = 2) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_ONEONE_MTL_kt, tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If

            If (tmpArgange = 3) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If

            If (tmpArgange = 4) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If

            ' A failed lookup stops the preparation at once. The exception carries the name at the
            ' same position as the current pass.
            If (tmpFound = False) Then
                Dim str() As String = {"ka", "kd", FITARG_KIN_ONEONE_MTL_kt, "Bmax", "BI"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, str(tmpArgange))
            End If

            ' In this model BI is the fifth argument, so the flag is tested on pass 4. The
            ' per-slot flags below are recorded for every argument regardless.
            If (tmpArgange = 4 And myFitArg(tmpFitArgIndex).allowNegative = True) Then
                _allowNegBI = True
            End If

            ' Every value of one argument gets the same id, scale, type and sign flag.
            ' tmpmapidxVector lists the slots of non-Constant arguments, in slot order, and so
            ' becomes the map from free-parameter position to flat slot.
            For tmpArg = 0 To tmpTempArr.Length - 1
                tmpargColl(tmpTempIndex) = tmpTempArr(tmpArg)
                tmpidVector(tmpTempIndex) = tmpArgange
                tmpScaleVariable(tmpTempIndex) = tmpTempScalar
                tmpParamTypeVector(tmpTempIndex) = myFitArg(tmpFitArgIndex).argumentType
                tmpAllowNeg(tmpTempIndex) = myFitArg(tmpFitArgIndex).allowNegative
                If (tmpParamTypeVector(tmpTempIndex) <> FitArgument.FitArgumentType.Constant) Then
                    tmpmapidxVector(tmpCopyCounter) = tmpTempIndex
                    tmpCopyCounter = tmpCopyCounter + 1
                End If

                tmpTempIndex = tmpTempIndex + 1
            Next tmpArg
        Next tmpArgange
        ' Trims to the slots actually filled. With no free parameters at all, tmpmapidxVector
        ' becomes zero-length.
        ReDim Preserve tmpargColl(tmpTempIndex - 1)
        ReDim Preserve tmpidVector(tmpTempIndex - 1)
        ReDim Preserve tmpParamTypeVector(tmpTempIndex - 1)
        ReDim Preserve tmpScaleVariable(tmpTempIndex - 1)
        ReDim Preserve tmpmapidxVector(tmpCopyCounter - 1)
        ReDim Preserve tmpAllowNeg(tmpTempIndex - 1)

        ' The curves are added to the solver in list order, so curve i here is the i used as the
        ' Local offset below.
        For i = 0 To myCurveArrayList.Count - 1

            tmpCrv = CType(myCurveArrayList.Item(i), CurveXYC)
            ' Gives the last position of the curve's subset ID if it repeats, or -1 if the ID is
            ' absent. It serves as the PerSet offset.
            tmpArg = Array.LastIndexOf(Of Integer)(_subSetIDvector, tmpCrv.subSetID)

            ' Example with 3 curves and 2 subsets, assuming one value for Global, one per curve
            ' for Local and Constant, and one per subset for PerSet. Take ka Global (slot 0), kd
            ' Local (1 to 3), kt Global (4), Bmax PerSet (5 to 6) and BI Constant (7 to 9). Curve
            ' 2 in subset position 1 gets 0, 3, 4, 6, 9. tmpmapidxVector is 0 to 6, since it
            ' excludes the BI slots.
            For j = 0 To nrKineticParam - 1
                ' Restarted for every parameter. After the scan it equals the first slot whose id
                ' is j, which is the start of that parameter's block.
                tmpTempIndex = 0
                For tmpIdx = 0 To tmpargColl.Length - 1
                    If (tmpidVector(tmpIdx) = j) Then
                        Exit For
                    End If
                    tmpTempIndex = tmpTempIndex + 1
                Next tmpIdx

10001:          Select Case tmpParamTypeVector(tmpTempIndex)
                    ' A Global value is shared, so every curve points to the single first slot of
                    ' the block.
                    Case FitArgument.FitArgumentType.Global
                        tmpidxVector(j) = tmpTempIndex

                    ' Local values are laid out one per curve, so the curve index is the offset.
                    Case FitArgument.FitArgumentType.Local
                        tmpidxVector(j) = tmpTempIndex + i

                    ' PerSet values are laid out one per subset, so the subset position is the
                    ' offset. Curves sharing a subset share the slot.
                    Case FitArgument.FitArgumentType.PerSet
                        tmpidxVector(j) = tmpTempIndex + tmpArg

                    ' Constant is addressed like Local, one slot per curve. Its slots are kept out
                    ' of tmpmapidxVector, so they are never part of _bestX.
                    Case FitArgument.FitArgumentType.Constant
                        tmpidxVector(j) = tmpTempIndex + i

                End Select
            Next j
            ' Each curve is added first, then given its data and parameter slots before the next
            ' curve is added.
            _odeS.addCrv()
            If allowCompress Then
                ' Compression 20061005
                CurveCompression(tmpCrv, tmpX, tmpf, tmpfd)
                ' On the compressed path the full x, y and c arrays go to addFDToLastCrv, and the
                ' tmpX, tmpf and tmpfd arrays from CurveCompression go to addToLastCrv. Unlike
                ' OneOne and Diss, compression here does not depend on curve length.
                _odeS.addFDToLastCrv(tmpCrv.x, tmpCrv.y, tmpCrv.c, tmpCrv.c.Length)
                _odeS.addToLastCrv(tmpX, tmpf, tmpfd, tmpX.Length)
            Else
                ' Uncompressed path: only the raw curve is added.
                _odeS.addToLastCrv(tmpCrv.x, tmpCrv.y, tmpCrv.c, tmpCrv.c.Length)
            End If

            ' Slots are passed in the fixed order ka, kd, kt, Bmax, BI.
            _odeS.setForLastCrv(tmpidxVector(0), tmpidxVector(1), tmpidxVector(2), tmpidxVector(3), tmpidxVector(4))
        Next i


        ' Copies the free values in slot order to form the starting vector. The three arrays must
        ' already hold at least tmpmapidxVector.Length elements.
        For tmpIdx = 0 To tmpmapidxVector.Length - 1
            _bestX(tmpIdx) = tmpargColl(tmpmapidxVector(tmpIdx))
            _scaleX(tmpIdx) = tmpScaleVariable(tmpmapidxVector(tmpIdx))
            _allowNeg(tmpIdx) = tmpAllowNeg(tmpmapidxVector(tmpIdx))
        Next tmpIdx
        ' The solver receives the whole flat vector, including Constant slots, together with the
        ' map of which slots are free.
        _odeS.setInitParam(tmpargColl, tmpScaleVariable, tmpargColl.Length, tmpmapidxVector, tmpAllowNeg, tmpmapidxVector.Length)

        ' The first argument is nrKineticParam, 5 here. The other numbers are passed as given.
        _odeS.setIntegrationProperties(nrKineticParam, 0.000000001, 3, 0.00001)
        Try
            ' A single evaluation at the starting values. Any exception from the solver is
            ' rethrown wrapped as FailedToInterpretArgument.
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
        Catch ex As Exception
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Applies the same gathering and slot mapping as odePrepKineticsDL to six arguments: ka, kd,
    ''' Bmax, BI, nB and vol. It has no compression option, so curves are always added with all
    ''' their points. DERFRACSTEP_INCFAC replaces the 3 given to setIntegrationProperties elsewhere.
    ''' </summary>
    Private Sub odePrepKineticsDP(ByVal myFitArg As FitArgument(), ByVal myCurveArrayList As ArrayList)

        ' BI is at position 3 in this order, not 4 as in odePrepKineticsDL. Anything keyed on a
        ' position must follow this list.
        Const nrKineticParam As Integer = 6
        Dim tmpIdx As Integer
        Dim tmpFound As Boolean
        Dim tmpFitArgIndex As Integer
        Dim tmpArg As Integer
        Dim tmpargColl() As Double
        Dim tmpCopyCounter As Integer
        Dim i As Integer
        Dim tmpArgange As Integer
        Dim tmpTempIndex As Integer
        Dim tmpidVector() As Double
        Dim tmpParamTypeVector() As FitArgument.FitArgumentType
        Dim tmpidxVector() As Integer
        Dim tmpmapidxVector() As Integer
        Dim j As Integer
        Dim tmpTempArr() As Double
        Dim tmpTempScalar As Double
        Dim tmpScaleVariable() As Double
        Dim tmpAllowNeg() As Boolean

        Dim tmpCrv As CurveXYC

        ' Same upper bound as in the other models: at most one value per curve for each of the six
        ' arguments.
        ReDim tmpargColl((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpidVector((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpParamTypeVector((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpScaleVariable((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpmapidxVector((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpAllowNeg((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpidxVector(nrKineticParam - 1)
        tmpTempIndex = 0
        tmpCopyCounter = 0
        ' Cleared so only this model's BI flag can set it.
        _allowNegBI = False


        ' Blocks fill in the order ka, kd, Bmax, BI, nB, vol, and each pass's index becomes the id
        ' of its slots.
        For tmpArgange = 0 To nrKineticParam - 1

            If (tmpArgange = 0) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka", tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If

            If (tmpArgange = 1) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd", tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If

            If (tmpArgange = 2) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If

            If (tmpArgange = 3) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If

            If (tmpArgange = 4) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_ONEONE_DEPL_nB, tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If

            If (tmpArgange = 5) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_ONEONE_DEPL_vol, tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If

            ' The name array matches the lookup order, so the message names the argument that
            ' failed.
            If (tmpFound = False) Then
                Dim str() As String = {"ka", "kd", "Bmax", "BI", FITARG_KIN_ONEONE_DEPL_nB, FITARG_KIN_ONEONE_DEPL_vol}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, str(tmpArgange))
            End If

            ' The test uses position 3 because BI comes fourth in this model.
            If (tmpArgange = 3 And myFitArg(tmpFitArgIndex).allowNegative = True) Then
                _allowNegBI = True
            End If

            ' Only non-Constant slots are counted into tmpmapidxVector, exactly as in the other
            ' preparations.
            For tmpArg = 0 To tmpTempArr.Length - 1
                tmpargColl(tmpTempIndex) = tmpTempArr(tmpArg)
                tmpidVector(tmpTempIndex) = tmpArgange
                tmpScaleVariable(tmpTempIndex) = tmpTempScalar
                tmpParamTypeVector(tmpTempIndex) = myFitArg(tmpFitArgIndex).argumentType
                tmpAllowNeg(tmpTempIndex) = myFitArg(tmpFitArgIndex).allowNegative
                If (tmpParamTypeVector(tmpTempIndex) <> FitArgument.FitArgumentType.Constant) Then
                    tmpmapidxVector(tmpCopyCounter) = tmpTempIndex
                    tmpCopyCounter = tmpCopyCounter + 1
                End If

                tmpTempIndex = tmpTempIndex + 1
            Next tmpArg
        Next tmpArgange
        ' After trimming, tmpCopyCounter is the number of free parameters copied into _bestX
        ' below.
        ReDim Preserve tmpargColl(tmpTempIndex - 1)
        ReDim Preserve tmpidVector(tmpTempIndex - 1)
        ReDim Preserve tmpParamTypeVector(tmpTempIndex - 1)
        ReDim Preserve tmpScaleVariable(tmpTempIndex - 1)
        ReDim Preserve tmpmapidxVector(tmpCopyCounter - 1)
        ReDim Preserve tmpAllowNeg(tmpTempIndex - 1)



        For i = 0 To myCurveArrayList.Count - 1

            tmpCrv = CType(myCurveArrayList.Item(i), CurveXYC)
            ' A subset ID missing from _subSetIDvector gives -1 here.
            tmpArg = Array.LastIndexOf(Of Integer)(_subSetIDvector, tmpCrv.subSetID)

            ' The scan finds the first slot with id j, which is the start of that parameter's
            ' block.
            For j = 0 To nrKineticParam - 1
                tmpTempIndex = 0
                For tmpIdx = 0 To tmpargColl.Length - 1
                    If (tmpidVector(tmpIdx) = j) Then
                        Exit For
                    End If
                    tmpTempIndex = tmpTempIndex + 1
                Next tmpIdx

10001:          Select Case tmpParamTypeVector(tmpTempIndex)
                    Case FitArgument.FitArgumentType.Global
                        tmpidxVector(j) = tmpTempIndex

                    Case FitArgument.FitArgumentType.Local
                        tmpidxVector(j) = tmpTempIndex + i

                    Case FitArgument.FitArgumentType.PerSet
                        ' Example: Bmax PerSet with two subset IDs and its block starting at slot
                        ' 5. Curves whose ID sits at position 1 all get slot 6.
                        tmpidxVector(j) = tmpTempIndex + tmpArg

                    Case FitArgument.FitArgumentType.Constant
                        tmpidxVector(j) = tmpTempIndex + i

                End Select
            Next j
            ' No compression on this path, whatever the curve length.
            _odeS.addCrv()
            _odeS.addToLastCrv(tmpCrv.x, tmpCrv.y, tmpCrv.c, tmpCrv.c.Length)
            ' Six slots in gathering order: ka, kd, Bmax, BI, nB, vol.
            _odeS.setForLastCrv(tmpidxVector(0), tmpidxVector(1), tmpidxVector(2), tmpidxVector(3), tmpidxVector(4), tmpidxVector(5))
        Next i


        'master
        For tmpIdx = 0 To tmpmapidxVector.Length - 1
            ' _bestX position k starts at flat slot tmpmapidxVector(k).
            _bestX(tmpIdx) = tmpargColl(tmpmapidxVector(tmpIdx))
            _scaleX(tmpIdx) = tmpScaleVariable(tmpmapidxVector(tmpIdx))
            _allowNeg(tmpIdx) = tmpAllowNeg(tmpmapidxVector(tmpIdx))
        Next tmpIdx
        ' The full vector with Constant slots and the free-slot map go to the solver together.
        _odeS.setInitParam(tmpargColl, tmpScaleVariable, tmpargColl.Length, tmpmapidxVector, tmpAllowNeg, tmpmapidxVector.Length)

        ' nrKineticParam is 6 here, and DERFRACSTEP_INCFAC (30) sits where the other models pass
        ' 3.
        _odeS.setIntegrationProperties(nrKineticParam, 0.000000001, DERFRACSTEP_INCFAC, 0.00001)

        Try
            ' A solver failure surfaces as RMathException FailedToInterpretArgument, carrying the
            ' original exception.
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
        Catch ex As Exception
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Four-argument version (ka, kd, Bmax, BI) of the same preparation. Compression applies only
    ''' to curves longer than 100 points. _oneoneDoIntegrate picks the first argument of
    ''' setIntegrationProperties.
    ''' </summary>
    Private Sub odePrepKineticsOneOne(ByVal myFitArg As FitArgument(), ByVal myCurveArrayList As ArrayList, Optional ByVal allowCompress As Boolean = True)

        ' The order ka, kd, Bmax, BI fixes the ids and the setForLastCrv argument order.
        Const nrKineticParam As Integer = 4

        Dim tmpIdx As Integer
        Dim tmpFound As Boolean
        Dim tmpFitArgIndex As Integer
        Dim tmpArg As Integer
        Dim tmpargColl() As Double
        Dim tmpCopyCounter As Integer
        Dim i As Integer
        Dim tmpArgange As Integer
        Dim tmpTempIndex As Integer
        Dim tmpidVector() As Double
        Dim tmpParamTypeVector() As FitArgument.FitArgumentType
        Dim tmpidxVector() As Integer
        Dim tmpmapidxVector() As Integer
        Dim j As Integer
        Dim tmpTempArr() As Double
        Dim tmpTempScalar As Double
        Dim tmpScaleVariable() As Double
        Dim tmpAllowNeg() As Boolean


        Dim tmpX() As Double
        Dim tmpf() As Double
        Dim tmpfd() As Double

        Dim tmpCrv As CurveXYC

        ReDim tmpargColl((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpidVector((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpParamTypeVector((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpScaleVariable((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpmapidxVector((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpAllowNeg((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpidxVector(nrKineticParam - 1)
        tmpTempIndex = 0
        tmpCopyCounter = 0
        ' Cleared so a flag left by another model cannot leak into this one.
        _allowNegBI = False
        For tmpArgange = 0 To nrKineticParam - 1

            If (tmpArgange = 0) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka", tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If

            If (tmpArgange = 1) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd", tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If

            If (tmpArgange = 2) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If

            If (tmpArgange = 3) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If


            If (tmpFound = False) Then
                Dim str() As String = {"ka", "kd", "Bmax", "BI"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, str(tmpArgange))
            End If

            ' BI is fourth here, so the flag is tested on pass 3.
            If (tmpArgange = 3 And myFitArg(tmpFitArgIndex).allowNegative = True) Then
                _allowNegBI = True
            End If

            For tmpArg = 0 To tmpTempArr.Length - 1
                tmpargColl(tmpTempIndex) = tmpTempArr(tmpArg)
                tmpidVector(tmpTempIndex) = tmpArgange
                tmpScaleVariable(tmpTempIndex) = tmpTempScalar
                tmpParamTypeVector(tmpTempIndex) = myFitArg(tmpFitArgIndex).argumentType
                tmpAllowNeg(tmpTempIndex) = myFitArg(tmpFitArgIndex).allowNegative
                If (tmpParamTypeVector(tmpTempIndex) <> FitArgument.FitArgumentType.Constant) Then
                    tmpmapidxVector(tmpCopyCounter) = tmpTempIndex
                    tmpCopyCounter = tmpCopyCounter + 1
                End If

                tmpTempIndex = tmpTempIndex + 1
            Next tmpArg
        Next tmpArgange
        ' Trims the over-allocated arrays to the filled slots.
        ReDim Preserve tmpargColl(tmpTempIndex - 1)
        ReDim Preserve tmpidVector(tmpTempIndex - 1)
        ReDim Preserve tmpParamTypeVector(tmpTempIndex - 1)
        ReDim Preserve tmpScaleVariable(tmpTempIndex - 1)
        ReDim Preserve tmpmapidxVector(tmpCopyCounter - 1)
        ReDim Preserve tmpAllowNeg(tmpTempIndex - 1)
        For i = 0 To myCurveArrayList.Count - 1

            tmpCrv = CType(myCurveArrayList.Item(i), CurveXYC)
            ' The subset position, used only by PerSet arguments.
            tmpArg = Array.LastIndexOf(Of Integer)(_subSetIDvector, tmpCrv.subSetID)

            For j = 0 To nrKineticParam - 1
                tmpTempIndex = 0
                For tmpIdx = 0 To tmpargColl.Length - 1
                    If (tmpidVector(tmpIdx) = j) Then
                        Exit For
                    End If
                    tmpTempIndex = tmpTempIndex + 1
                Next tmpIdx

10001:          Select Case tmpParamTypeVector(tmpTempIndex)
                    ' Every curve points to the one shared slot.
                    Case FitArgument.FitArgumentType.Global
                        tmpidxVector(j) = tmpTempIndex

                    Case FitArgument.FitArgumentType.Local
                        tmpidxVector(j) = tmpTempIndex + i

                    Case FitArgument.FitArgumentType.PerSet
                        tmpidxVector(j) = tmpTempIndex + tmpArg

                    Case FitArgument.FitArgumentType.Constant
                        tmpidxVector(j) = tmpTempIndex + i

                End Select
            Next j
            _odeS.addCrv()
            ' Both conditions must hold. A curve of 100 points or fewer, or any curve when
            ' allowCompress is False, is added raw.
            If (tmpCrv.x.Length > 100) And allowCompress Then
                'Compression 2006
                CurveCompression(tmpCrv, tmpX, tmpf, tmpfd)
                ' Full data to addFDToLastCrv, compressed arrays to addToLastCrv, in that order.
                _odeS.addFDToLastCrv(tmpCrv.x, tmpCrv.y, tmpCrv.c, tmpCrv.c.Length)
                _odeS.addToLastCrv(tmpX, tmpf, tmpfd, tmpX.Length)
            Else
                _odeS.addToLastCrv(tmpCrv.x, tmpCrv.y, tmpCrv.c, tmpCrv.c.Length)
            End If

            ' Four slots in gathering order.
            _odeS.setForLastCrv(tmpidxVector(0), tmpidxVector(1), tmpidxVector(2), tmpidxVector(3))
        Next i

        'master
        For tmpIdx = 0 To tmpmapidxVector.Length - 1
            ' Builds the starting, scale and sign vectors from the free slots only.
            _bestX(tmpIdx) = tmpargColl(tmpmapidxVector(tmpIdx))
            _scaleX(tmpIdx) = tmpScaleVariable(tmpmapidxVector(tmpIdx))
            _allowNeg(tmpIdx) = tmpAllowNeg(tmpmapidxVector(tmpIdx))
        Next tmpIdx
        _odeS.setInitParam(tmpargColl, tmpScaleVariable, tmpargColl.Length, tmpmapidxVector, tmpAllowNeg, tmpmapidxVector.Length)

        ' True passes nrKineticParam (4). False passes 8 as the first argument, with the other
        ' numbers unchanged.
        If _oneoneDoIntegrate Then
            _odeS.setIntegrationProperties(nrKineticParam, 0.000000001, 3, 0.00001)
        Else
            _odeS.setIntegrationProperties(8, 0.000000001, 3, 0.00001)
        End If
        Try
            ' One evaluation at the starting values. Errors are rethrown as
            ' FailedToInterpretArgument.
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
        Catch ex As Exception
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Gathers Bzero and kd with the same slot mapping and loads the curves into _odeS. Compression
    ''' applies only to curves longer than 100 points. The equation type is set with setEqType(9) in
    ''' place of setIntegrationProperties, then one evaluation runs.
    ''' </summary>
    Private Sub odePrepKineticsOneOneDiss(ByVal myFitArg As FitArgument(), ByVal myCurveArrayList As ArrayList, Optional ByVal allowCompress As Boolean = True)

        ' Position 0 is Bzero and position 1 is kd, which is the reverse of the order passed to
        ' setForLastCrv.
        Const nrKineticParam As Integer = 2

        Dim tmpIdx As Integer
        Dim tmpFound As Boolean
        Dim tmpFitArgIndex As Integer
        Dim tmpArg As Integer
        Dim tmpargColl() As Double
        Dim tmpCopyCounter As Integer
        Dim i As Integer
        Dim tmpArgange As Integer
        Dim tmpTempIndex As Integer
        Dim tmpidVector() As Double
        Dim tmpParamTypeVector() As FitArgument.FitArgumentType
        Dim tmpidxVector() As Integer
        Dim tmpmapidxVector() As Integer
        Dim j As Integer
        Dim tmpTempArr() As Double
        Dim tmpTempScalar As Double
        Dim tmpScaleVariable() As Double
        Dim tmpAllowNeg() As Boolean

        Dim tmpX() As Double
        Dim tmpf() As Double
        Dim tmpfd() As Double

        Dim tmpCrv As CurveXYC

        ReDim tmpargColl((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpidVector((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpParamTypeVector((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpScaleVariable((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpmapidxVector((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpAllowNeg((nrKineticParam * myCurveArrayList.Count) - 1)
        ReDim tmpidxVector(nrKineticParam - 1)
        tmpTempIndex = 0
        tmpCopyCounter = 0
        ' This model has no BI argument, so _allowNegBI is always False after this method.
        _allowNegBI = False
        For tmpArgange = 0 To nrKineticParam - 1

            If (tmpArgange = 0) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_ONEONE_DISSONLY_Bzero, tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If

            If (tmpArgange = 1) Then
                tmpFound = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd", tmpTempArr, tmpTempScalar, tmpFitArgIndex)
            End If


            ' The message names Bzero or kd, matching the failed pass.
            If (tmpFound = False) Then
                Dim str() As String = {FITARG_KIN_ONEONE_DISSONLY_Bzero, "kd"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, str(tmpArgange))
            End If


            ' As in the other models, every value of the argument shares one id, scale, type and
            ' sign flag.
            For tmpArg = 0 To tmpTempArr.Length - 1
                tmpargColl(tmpTempIndex) = tmpTempArr(tmpArg)
                tmpidVector(tmpTempIndex) = tmpArgange
                tmpScaleVariable(tmpTempIndex) = tmpTempScalar
                tmpParamTypeVector(tmpTempIndex) = myFitArg(tmpFitArgIndex).argumentType
                tmpAllowNeg(tmpTempIndex) = myFitArg(tmpFitArgIndex).allowNegative
                If (tmpParamTypeVector(tmpTempIndex) <> FitArgument.FitArgumentType.Constant) Then
                    tmpmapidxVector(tmpCopyCounter) = tmpTempIndex
                    tmpCopyCounter = tmpCopyCounter + 1
                End If

                tmpTempIndex = tmpTempIndex + 1
            Next tmpArg
        Next tmpArgange
        ReDim Preserve tmpargColl(tmpTempIndex - 1)
        ReDim Preserve tmpidVector(tmpTempIndex - 1)
        ReDim Preserve tmpParamTypeVector(tmpTempIndex - 1)
        ReDim Preserve tmpScaleVariable(tmpTempIndex - 1)
        ReDim Preserve tmpmapidxVector(tmpCopyCounter - 1)
        ReDim Preserve tmpAllowNeg(tmpTempIndex - 1)
        For i = 0 To myCurveArrayList.Count - 1

            tmpCrv = CType(myCurveArrayList.Item(i), CurveXYC)
            ' Subset position for PerSet offsets, -1 if the ID is absent.
            tmpArg = Array.LastIndexOf(Of Integer)(_subSetIDvector, tmpCrv.subSetID)

            For j = 0 To nrKineticParam - 1
                tmpTempIndex = 0
                For tmpIdx = 0 To tmpargColl.Length - 1
                    If (tmpidVector(tmpIdx) = j) Then
                        Exit For
                    End If
                    tmpTempIndex = tmpTempIndex + 1
                Next tmpIdx

10001:          Select Case tmpParamTypeVector(tmpTempIndex)
                    Case FitArgument.FitArgumentType.Global
                        tmpidxVector(j) = tmpTempIndex

                    Case FitArgument.FitArgumentType.Local
                        tmpidxVector(j) = tmpTempIndex + i

                    Case FitArgument.FitArgumentType.PerSet
                        tmpidxVector(j) = tmpTempIndex + tmpArg

                    Case FitArgument.FitArgumentType.Constant
                        tmpidxVector(j) = tmpTempIndex + i

                End Select
            Next j
            _odeS.addCrv()
            ' Curves of 100 points or fewer are never compressed.
            If (tmpCrv.x.Length > 100) And allowCompress Then
                'Compression 2006
                CurveCompression(tmpCrv, tmpX, tmpf, tmpfd)
                _odeS.addFDToLastCrv(tmpCrv.x, tmpCrv.y, tmpCrv.c, tmpCrv.c.Length)
                _odeS.addToLastCrv(tmpX, tmpf, tmpfd, tmpX.Length)
            Else
                _odeS.addToLastCrv(tmpCrv.x, tmpCrv.y, tmpCrv.c, tmpCrv.c.Length)
            End If

            ' The order is swapped relative to gathering: kd's slot goes first and Bzero's second.
            _odeS.setForLastCrv(tmpidxVector(1), tmpidxVector(0))
        Next i

        'master
        For tmpIdx = 0 To tmpmapidxVector.Length - 1
            ' The free values, in slot order, become _bestX.
            _bestX(tmpIdx) = tmpargColl(tmpmapidxVector(tmpIdx))
            _scaleX(tmpIdx) = tmpScaleVariable(tmpmapidxVector(tmpIdx))
            _allowNeg(tmpIdx) = tmpAllowNeg(tmpmapidxVector(tmpIdx))
        Next tmpIdx
        _odeS.setInitParam(tmpargColl, tmpScaleVariable, tmpargColl.Length, tmpmapidxVector, tmpAllowNeg, tmpmapidxVector.Length)
        ' The equation type is chosen by number, and setIntegrationProperties is not called on
        ' this path.
        _odeS.setEqType(9)
        Try
            ' A single evaluation. Its result is kept in _bestSsqr, and any failure is wrapped in
            ' RMathException.
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
        Catch ex As Exception
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, ex)
        End Try

    End Sub

End Class
