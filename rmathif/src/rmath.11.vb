Partial Public Class RMath

#Region "Private Members"

#Region "Target Funtions for fitting"
    ''' <summary>
    ''' Straight-line model y = k*x + m evaluated at every x of every input curve. It fills
    ''' outCurveArraylist with one model curve per input curve, in input order, and returns in ssqr
    ''' the squared residuals summed over all points of all curves.
    ''' </summary>
    Private Function TargetLinear(ByVal myFitArg() As FitArgument, _
                                  ByVal myCurveArrayList As ArrayList, _
                                  ByRef outCurveArraylist As ArrayList, _
                                  ByRef ssqr As Double) As Boolean
        ' Linear Target Function

        Dim Ak() As Double, Ak0 As Double, Am() As Double, Am0 As Double
        Dim i1 As Integer, i2 As Integer, k As Double, m As Double
        Dim inCurve As CurveXYC, outCurve As CurveXYC, ix As Integer

        ' FindArgument returns False when the name is missing or its value count does not fit its
        ' type; that is turned into an exception naming the argument.
        If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "k", Ak, Ak0) Then
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, _
                                     "k")
        End If
        If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "m", Am, Am0) Then
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, _
                                     "m")
        End If

        ' The output list is emptied so its indices line up with the input list, and ssqr starts
        ' at zero because it accumulates across all curves.
        outCurveArraylist.Clear()
        ssqr = 0.0R
        For i1 = 0 To myCurveArrayList.Count - 1
            inCurve = DirectCast(myCurveArrayList(i1), CurveXYC)
            outCurve.CopyFrom(inCurve)

            ' find K
            If Ak.Length = 1 Then
                ' Values are chosen by array length. One value is shared by all curves, as many
                ' values as curves are read by curve position, and any other length is read at the
                ' curve's subset position. Length is tested before type, so a PerSet argument
                ' whose set count equals the curve count is read by curve position.
                k = Ak(0)
            ElseIf Ak.Length = myCurveArrayList.Count Then
                k = Ak(i1)
            Else
                ' Example: four curves with IDs 3, 3, 7, 7 give _subSetIDvector {0, 3, 7}, so a
                ' PerSet argument holds three values and a curve with ID 7 reads the value at
                ' index 2.
                ix = Array.LastIndexOf(_subSetIDvector, inCurve.subSetID)
                k = Ak(ix)
            End If
            ' The stored value is multiplied by the argument's scale, so a stored 2 with scale 0.5
            ' gives k = 1.
            k = k * Ak0

            ' find m
            If Am.Length = 1 Then
                m = Am(0)
            ElseIf Am.Length = myCurveArrayList.Count Then
                m = Am(i1)
            Else
                ix = Array.LastIndexOf(_subSetIDvector, inCurve.subSetID)
                m = Am(ix)
            End If
            m = m * Am0

            For i2 = 0 To inCurve.x.Length - 1
                outCurve.x(i2) = inCurve.x(i2)
                ' Example: k = 1, m = 3 and x = 4 give y = 7; a measured y of 6 adds (7 - 6)^2 = 1
                ' to ssqr.
                outCurve.y(i2) = k * outCurve.x(i2) + m
                ssqr = ssqr + (outCurve.y(i2) - inCurve.y(i2)) ^ 2
            Next

            outCurveArraylist.Add(outCurve)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Overload for callers that need only the model curves; ssqr is computed and thrown away.
    ''' </summary>
    Private Function TargetAffinity(ByVal myFitArg() As FitArgument, _
                                    ByVal myCurveArrayList As ArrayList, _
                                    ByRef outCurveArraylist As ArrayList) As Boolean
        'Affinity

        Dim ssqr As Double
        Return TargetAffinity(myFitArg, myCurveArrayList, outCurveArraylist, ssqr)

    End Function
    ''' <summary>
    ''' Overload for callers that need only ssqr as the fit objective; the model curves go to a
    ''' throwaway list.
    ''' </summary>
    Private Function TargetAffinity(ByVal myFitArg() As FitArgument, _
                                    ByVal myCurveArrayList As ArrayList, _
                                    ByRef ssqr As Double) As Boolean
        'Affinity

        Dim myList As New ArrayList
        Dim myFlag As Boolean
        myFlag = TargetAffinity(myFitArg, myCurveArrayList, myList, ssqr)
        myList.Clear()
        Return myFlag

    End Function

    ''' <summary>
    ''' One-site saturation binding y = Bmax*x/(x + KD). It adds AggC*x when _fitFunction is
    ''' AffinityWithAggregation, or a constant Offset when it is AffinityWithOffset. Both extras
    ''' share the Aoffset array and the scale offs0, and every value is resolved per curve by the
    ''' same length rule and scale as in TargetLinear.
    ''' </summary>
    Private Function TargetAffinity(ByVal myFitArg() As FitArgument, _
                                    ByVal myCurveArrayList As ArrayList, _
                                    ByRef outCurveArraylist As ArrayList, _
                                    ByRef ssqr As Double) As Boolean
        'Affinity

        Dim Ak() As Double, Ak0 As Double, AB() As Double, AB0 As Double
        Dim i1 As Integer, i2 As Integer, k As Double, B As Double
        Dim inCurve As CurveXYC, outCurve As CurveXYC, Aoffset() As Double, offs As Double, offs0 As Double, offs1 As Double, ix1 As Integer = -1

        If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_AFFINITY_KD, Ak, Ak0) Then
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, _
                                     FITARG_AFFINITY_KD)
        End If
        If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", AB, AB0) Then
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, _
                                     "Bmax")
        End If

        ' Each extra argument is required only by its own variant. For the plain model Aoffset
        ' stays unassigned and is never indexed, because the final branch below sets both extra
        ' terms to zero.
        If _fitFunction = targetfcn.AffinityWithAggregation Then
            If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_AFFINITY_AggC, Aoffset, offs0) Then
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, _
                                       FITARG_AFFINITY_AggC)
            End If
        End If
        If _fitFunction = targetfcn.AffinityWithOffset Then
            If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_AFFINITY_Offset, Aoffset, offs0) Then
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, _
                                       FITARG_AFFINITY_Offset)
            End If
        End If

        outCurveArraylist.Clear()
        ssqr = 0.0R
        For i1 = 0 To myCurveArrayList.Count - 1
            inCurve = DirectCast(myCurveArrayList(i1), CurveXYC)
            outCurve.CopyFrom(inCurve)

            ' find K
            If Ak.Length = 1 Then
                k = Ak(0)
            ElseIf Ak.Length = myCurveArrayList.Count Then
                k = Ak(i1)
            Else
                ix1 = Array.LastIndexOf(_subSetIDvector, inCurve.subSetID)
                k = Ak(ix1)
            End If
            k = k * Ak0

            ' find B
            If AB.Length = 1 Then
                B = AB(0)
            ElseIf AB.Length = myCurveArrayList.Count Then
                B = AB(i1)
            Else
                ix1 = Array.LastIndexOf(_subSetIDvector, inCurve.subSetID)
                B = AB(ix1)
            End If
            B = B * AB0

            ' find offset
            If _fitFunction = targetfcn.AffinityWithAggregation Then
                ' AggC becomes offs, the slope of a term proportional to x, and the constant offs1
                ' is zeroed.
                If Aoffset.Length = 1 Then
                    offs = Aoffset(0)
                ElseIf Aoffset.Length = myCurveArrayList.Count Then
                    offs = Aoffset(i1)
                Else
                    ix1 = Array.LastIndexOf(_subSetIDvector, inCurve.subSetID)
                    offs = Aoffset(ix1)
                End If
                offs = offs * offs0
                offs1 = 0.0R
            ElseIf _fitFunction = targetfcn.AffinityWithOffset Then
                ' Offset becomes the constant offs1 and the linear term is zeroed, so at most one
                ' extra term ever applies.
                If Aoffset.Length = 1 Then
                    offs1 = Aoffset(0)
                ElseIf Aoffset.Length = myCurveArrayList.Count Then
                    offs1 = Aoffset(i1)
                Else
                    ix1 = Array.LastIndexOf(_subSetIDvector, inCurve.subSetID)
                    offs1 = Aoffset(ix1)
                End If
                offs1 = offs1 * offs0
                offs = 0.0R
            Else
                offs = 0.0R
                offs1 = 0.0R
            End If

            For i2 = 0 To inCurve.x.Length - 1
                outCurve.x(i2) = inCurve.x(i2)
                ' Example: Bmax = 10 and KD = 2 at x = 2 give 10*2/4 = 5, half of Bmax because x
                ' equals KD. With AggC = 0.5 the aggregation variant adds 1, giving 6; with Offset
                ' = 0.5 the offset variant gives 5.5.
                outCurve.y(i2) = B * outCurve.x(i2) / (outCurve.x(i2) + k) + offs * outCurve.x(i2) + offs1
                ssqr = ssqr + (outCurve.y(i2) - inCurve.y(i2)) ^ 2
            Next

            outCurveArraylist.Add(outCurve)
        Next

        Return True
    End Function


    ''' <summary>
    ''' Overload that returns only the model curves and discards ssqr.
    ''' </summary>
    Private Function TargetAffinity1t2(ByVal myFitArg() As FitArgument, _
                               ByVal myCurveArrayList As ArrayList, _
                               ByRef outCurveArraylist As ArrayList) As Boolean
        ' Affinity with two receptor populations

        Dim ssqr As Double
        Return TargetAffinity1t2(myFitArg, myCurveArrayList, outCurveArraylist, ssqr)

    End Function
    ''' <summary>
    ''' Overload that returns only ssqr; the curves go to a throwaway list.
    ''' </summary>
    Private Function TargetAffinity1t2(ByVal myFitArg() As FitArgument, _
                                   ByVal myCurveArrayList As ArrayList, _
                                   ByRef ssqr As Double) As Boolean
        ' Affinity with two receptor populations

        Dim myList As New ArrayList
        Dim myFlag As Boolean

        myFlag = TargetAffinity1t2(myFitArg, myCurveArrayList, myList, ssqr)
        myList.Clear()
        Return myFlag

    End Function
    ''' <summary>
    ''' Two-site binding: the sum of two saturation terms with independent KD1/Bmax1 and KD2/Bmax2.
    ''' Each is resolved per curve by the same length rule and scale as in TargetLinear. No offset
    ''' variant is applied here.
    ''' </summary>
    Private Function TargetAffinity1t2(ByVal myFitArg() As FitArgument, _
                           ByVal myCurveArrayList As ArrayList, _
                           ByRef outCurveArraylist As ArrayList, _
                           ByRef ssqr As Double) As Boolean
        ' Affinity with two receptor populations

        Dim Ak1() As Double, Ak10 As Double, Am1() As Double, Am10 As Double
        Dim Ak2() As Double, Ak20 As Double, Am2() As Double, Am20 As Double
        Dim i1 As Integer, i2 As Integer, k1 As Double, m1 As Double, k2 As Double, m2 As Double
        Dim inCurve As CurveXYC, outCurve As CurveXYC, ix1 As Integer = -1

        If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_AFFINITY1t2_KD1, Ak1, Ak10) Then
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, _
                                     FITARG_AFFINITY1t2_KD1)
        End If
        If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax1", Am1, Am10) Then
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, _
                                     "Bmax1")
        End If
        If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_AFFINITY1t2_KD2, Ak2, Ak20) Then
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, _
                                     FITARG_AFFINITY1t2_KD2)
        End If
        If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax2", Am2, Am20) Then
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, _
                                     "Bmax2")
        End If

        outCurveArraylist.Clear()
        ssqr = 0.0R
        For i1 = 0 To myCurveArrayList.Count - 1
            inCurve = DirectCast(myCurveArrayList(i1), CurveXYC)
            outCurve.CopyFrom(inCurve)

            ' find Kd1
            If Ak1.Length = 1 Then
                k1 = Ak1(0)
            ElseIf Ak1.Length = myCurveArrayList.Count Then
                k1 = Ak1(i1)
            Else
                ix1 = Array.LastIndexOf(_subSetIDvector, inCurve.subSetID)
                k1 = Ak1(ix1)
            End If
            k1 = k1 * Ak10

            ' find Bmax1
            If Am1.Length = 1 Then
                m1 = Am1(0)
            ElseIf Am1.Length = myCurveArrayList.Count Then
                m1 = Am1(i1)
            Else
                ix1 = Array.LastIndexOf(_subSetIDvector, inCurve.subSetID)
                m1 = Am1(ix1)
            End If
            m1 = m1 * Am10

            ' find Kd2
            If Ak2.Length = 1 Then
                k2 = Ak2(0)
            ElseIf Ak2.Length = myCurveArrayList.Count Then
                k2 = Ak2(i1)
            Else
                ix1 = Array.LastIndexOf(_subSetIDvector, inCurve.subSetID)
                k2 = Ak2(ix1)
            End If
            k2 = k2 * Ak20

            ' find Bmax2
            If Am2.Length = 1 Then
                m2 = Am2(0)
            ElseIf Am2.Length = myCurveArrayList.Count Then
                m2 = Am2(i1)
            Else
                ix1 = Array.LastIndexOf(_subSetIDvector, inCurve.subSetID)
                m2 = Am2(ix1)
            End If
            m2 = m2 * Am20

            For i2 = 0 To inCurve.x.Length - 1
                outCurve.x(i2) = inCurve.x(i2)
                ' Example: Bmax1 = 10, KD1 = 1, Bmax2 = 4 and KD2 = 3 at x = 3 give 10*3/4 + 4*3/6
                ' = 7.5 + 2 = 9.5.
                outCurve.y(i2) = m1 * outCurve.x(i2) / (outCurve.x(i2) + k1) _
                               + m2 * outCurve.x(i2) / (outCurve.x(i2) + k2)
                ssqr = ssqr + (outCurve.y(i2) - inCurve.y(i2)) ^ 2
            Next

            outCurveArraylist.Add(outCurve)
        Next

        Return True
    End Function


    ''' <summary>
    ''' Overload that returns only the model curves and discards ssqr.
    ''' </summary>
    Private Function TargetEc50(ByVal myFitArg() As FitArgument, _
                                ByVal myCurveArrayList As ArrayList, _
                                ByVal isHighToLow As Boolean, _
                                ByRef outCurveArraylist As ArrayList) As Boolean
        ' EC50

        Dim ssqr As Double
        Return TargetEc50(myFitArg, myCurveArrayList, isHighToLow, outCurveArraylist, ssqr)

    End Function
    ''' <summary>
    ''' Overload that returns only ssqr; the curves go to a throwaway list.
    ''' </summary>
    Private Function TargetEc50(ByVal myFitArg() As FitArgument, _
                                ByVal myCurveArrayList As ArrayList, _
                                ByVal isHighToLow As Boolean, _
                                    ByRef ssqr As Double) As Boolean
        ' EC50

        Dim myList As New ArrayList
        Dim mySt As Boolean
        mySt = TargetEc50(myFitArg, myCurveArrayList, isHighToLow, myList, ssqr)
        myList.Clear()

        Return mySt

    End Function
    ''' <summary>
    ''' Sigmoid dose-response model shared by the EC50 and 4P variants. Both fill the same four
    ''' arrays: Rhigh, Rlow, A1 and A2 take the top, bottom, EC50 and Hill-slope slots. isHighToLow
    ''' is passed in by the caller, not taken from _fitFunction, and it chooses the direction of the
    ''' curve.
    ''' </summary>
    Private Function TargetEc50(ByVal myFitArg() As FitArgument, _
                                ByVal myCurveArrayList As ArrayList, _
                                ByVal isHighToLow As Boolean, _
                                ByRef outCurveArraylist As ArrayList, _
                                ByRef ssqr As Double) As Boolean
        ' EC50

        Dim Atop() As Double, Atop0 As Double, ABot() As Double, ABot0 As Double
        Dim AEc50() As Double, AEc500 As Double, Ahill() As Double, Ahill0 As Double
        Dim i1 As Integer, i2 As Integer, myTop As Double, myBot As Double, myEc50 As Double, _
            myHill As Double, ix1 As Integer = -1
        Dim inCurve As CurveXYC, outCurve As CurveXYC

        ' All four names are looked up before any failure is reported. ix1 starts at -1 and each
        ' failed lookup overwrites it, so when several are missing the exception names the last
        ' one in Top, Bottom, EC50, HillSlope order.
        If _fitFunction = targetfcn.EC50hilo Or _fitFunction = targetfcn.EC50lohi Then
            If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_EC50_Top, Atop, Atop0) Then
                ix1 = 0
            End If
            If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_EC50_Bottom, ABot, ABot0) Then
                ix1 = 1
            End If
            If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_EC50_EC50, AEc50, AEc500) Then
                ix1 = 2
            End If
            If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_EC50_HillSlope, Ahill, Ahill0) Then
                ix1 = 3
            End If
            If ix1 >= 0 Then
                Dim myStrs() As String = {FITARG_EC50_Top, _
                                          FITARG_EC50_Bottom, _
                                          FITARG_EC50_EC50, _
                                          FITARG_EC50_HillSlope}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, _
                                         myStrs(ix1))
            End If

        Else
            ' Any _fitFunction other than the two EC50 variants takes the 4P names, checked in the
            ' same last-missing-wins way.
            If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_4P_Rhi, Atop, Atop0) Then
                ix1 = 0
            End If
            If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_4P_Rlo, ABot, ABot0) Then
                ix1 = 1
            End If
            If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_4P_A1, AEc50, AEc500) Then
                ix1 = 2
            End If
            If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_4P_A2, Ahill, Ahill0) Then
                ix1 = 3
            End If
            If ix1 >= 0 Then
                Dim myStrs() As String = {FITARG_4P_Rhi, _
                                          FITARG_4P_Rlo, _
                                          FITARG_4P_A1, _
                                          FITARG_4P_A2}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, _
                                         myStrs(ix1))
            End If
        End If

        ' ix1 is still -1 here because any failure has already thrown. Below it is reused as the
        ' subset position for PerSet values.
        outCurveArraylist.Clear()
        ssqr = 0.0R
        For i1 = 0 To myCurveArrayList.Count - 1
            inCurve = DirectCast(myCurveArrayList(i1), CurveXYC)
            outCurve.CopyFrom(inCurve)
            ' find myTop
            If Atop.Length = 1 Then
                myTop = Atop(0)
            ElseIf Atop.Length = myCurveArrayList.Count Then
                myTop = Atop(i1)
            Else
                ix1 = Array.LastIndexOf(_subSetIDvector, inCurve.subSetID)
                myTop = Atop(ix1)
            End If
            myTop = myTop * Atop0

            ' find myBot
            If ABot.Length = 1 Then
                myBot = ABot(0)
            ElseIf ABot.Length = myCurveArrayList.Count Then
                myBot = ABot(i1)
            Else
                ix1 = Array.LastIndexOf(_subSetIDvector, inCurve.subSetID)
                myBot = ABot(ix1)
            End If
            myBot = myBot * ABot0

            ' find myEc50
            If AEc50.Length = 1 Then
                myEc50 = AEc50(0)
            ElseIf AEc50.Length = myCurveArrayList.Count Then
                myEc50 = AEc50(i1)
            Else
                ix1 = Array.LastIndexOf(_subSetIDvector, inCurve.subSetID)
                myEc50 = AEc50(ix1)
            End If
            myEc50 = myEc50 * AEc500

            ' find myHill
            If Ahill.Length = 1 Then
                myHill = Ahill(0)
            ElseIf Ahill.Length = myCurveArrayList.Count Then
                myHill = Ahill(i1)
            Else
                ix1 = Array.LastIndexOf(_subSetIDvector, inCurve.subSetID)
                myHill = Ahill(ix1)
            End If
            myHill = myHill * Ahill0

            ' High to low: y tends to Top as x nears 0 and to Bottom as x grows (for a positive
            ' slope), passing their midpoint at x = EC50. Example: Top 100, Bottom 0, EC50 10 and
            ' slope 1 give 50 at x = 10 and 100/(1 + 3) = 25 at x = 30.
            If isHighToLow Then
                For i2 = 0 To inCurve.x.Length - 1
                    outCurve.x(i2) = inCurve.x(i2)
                    outCurve.y(i2) = myBot + (myTop - myBot) / (1 + (outCurve.x(i2) / myEc50) ^ myHill)
                    ssqr = ssqr + (outCurve.y(i2) - inCurve.y(i2)) ^ 2
                Next
            Else
                ' Low to high subtracts the same fraction from Top, so y starts near Bottom. The
                ' same numbers give 50 at x = 10 and 100 - 25 = 75 at x = 30.
                For i2 = 0 To inCurve.x.Length - 1
                    outCurve.x(i2) = inCurve.x(i2)
                    outCurve.y(i2) = myTop - (myTop - myBot) / (1 + (outCurve.x(i2) / myEc50) ^ myHill)
                    ssqr = ssqr + (outCurve.y(i2) - inCurve.y(i2)) ^ 2
                Next
            End If
            outCurveArraylist.Add(outCurve)
        Next

        Return True
    End Function

#End Region

#Region "Utilities for Target Functions"
    ''' <summary>
    ''' Overload for callers that do not need the position of the matched argument.
    ''' </summary>
    Private Function FindArgument(ByVal myFitArg() As FitArgument, ByVal myCurveArraylist As ArrayList, _
                ByVal numberOfSubSets As Integer, ByVal argName As String, ByRef argumentValues() As Double, _
                ByRef argScale As Double) As Boolean

        Dim tmp As Integer
        Return FindArgument(myFitArg, myCurveArraylist, numberOfSubSets, argName, argumentValues, _
                            argScale, tmp)

    End Function


    ''' <summary>
    ''' Scans every argument without stopping, so when two share argName the last one's values,
    ''' scale and position win. Local and Constant need one value per curve and PerSet one per
    ''' subset; any other type copies only its first value, giving the length-1 array that target
    ''' functions share across curves. A count mismatch returns False at once even though the name
    ''' matched.
    ''' </summary>
    Private Function FindArgument(ByVal myFitArg() As FitArgument, ByVal myCurveArraylist As ArrayList, _
                  ByVal numberOfSubSets As Integer, ByVal argName As String, ByRef argumentValues() As Double, _
                  ByRef argScale As Double, ByRef myIx As Integer) As Boolean
        ' if it is not there, return false
        ' if it is there, fill argumentValues and argScale, return true

        Dim ii As Integer, jj As Integer
        Dim myFitArgs As FitArgument
        Dim foundFlag As Boolean = False

        ' myIx stays -1 when no name matches, and in that case argumentValues and argScale keep
        ' whatever the caller passed in.
        myIx = -1
        For ii = 0 To myFitArg.Length - 1
            myFitArgs = myFitArg(ii)

            If argName.Equals(myFitArgs.name) Then
                foundFlag = True
                myIx = ii
                If myFitArgs.argumentType = FitArgument.FitArgumentType.Local _
                    Or myFitArgs.argumentType = FitArgument.FitArgumentType.Constant Then
                    If myFitArgs.fitVariable.Length = myCurveArraylist.Count Then
                        ReDim argumentValues(0 To myCurveArraylist.Count - 1)
                    Else
                        Return False
                    End If
                ElseIf myFitArgs.argumentType = FitArgument.FitArgumentType.PerSet Then
                    If myFitArgs.fitVariable.Length = numberOfSubSets Then
                        ReDim argumentValues(0 To numberOfSubSets - 1)
                    Else
                        Return False
                    End If
                Else
                    ReDim argumentValues(0 To 0)
                End If

                For jj = 0 To argumentValues.Length - 1
                    argumentValues(jj) = myFitArgs.fitVariable(jj)
                Next
                ' The scale is returned unapplied; each target function multiplies every resolved
                ' value by it.
                argScale = myFitArgs.scale
            End If
        Next

        Return foundFlag

    End Function
#End Region

#Region "Generating Vector of DOE Lags"
    ''' <summary>
    ''' Collects distinct subset IDs in order of first appearance. The vector starts as one element
    ''' holding 0, so index 0 always stands for ID 0 and is counted in Length. Example: curves with
    ''' IDs 2, 5, 2 give {0, 2, 5}, Length 3, and a curve with ID 0 maps to index 0 without being
    ''' added again.
    ''' </summary>
    Private Sub findSubsetIDs(ByVal myCurveArrayList As ArrayList, _
                              ByRef subSetIDvector() As Integer)
        ' part of parameter checker for set rlss
        ' find vector of subsets

        ReDim subSetIDvector(0 To 0)
        Dim i1 As Integer
        Dim tmpCurve As CurveXYC
        Dim mySetNew As Boolean

        For Each tmpCurve In myCurveArrayList
            mySetNew = True
            ' Every stored ID is compared, so a repeated ID leaves mySetNew False and is not
            ' appended; since IDs stay unique, LastIndexOf in the target functions finds the only
            ' match.
            For i1 = 0 To subSetIDvector.Length - 1
                If tmpCurve.subSetID = subSetIDvector(i1) Then
                    mySetNew = False
                End If
            Next

            If mySetNew Then
                ' ReDim Preserve grows the array by one and keeps the earlier IDs; the new ID then
                ' goes in the last slot.
                ReDim Preserve subSetIDvector(0 To subSetIDvector.Length)
                subSetIDvector(subSetIDvector.Length - 1) = tmpCurve.subSetID
            End If
        Next

    End Sub
    ''' <summary>
    ''' Fills the caller-sized indexVec with the indices 0 to Length-1 in strided order. The stride
    ''' is lag + 1, with lag first lowered in steps of 3 until it is at most 0.6 times the length.
    ''' Example: Length 10 and lag 4 keep stride 5 and give 0, 5, 1, 6, 2, 7, 3, 8, 4, 9; lag 10
    ''' drops to 7 and then 4 and gives the same order.
    ''' </summary>
    Private Function getDOEindexVec(ByRef indexVec() As Integer, ByVal lag As Integer) As Boolean
        ' indexes for DOE, stuff the array indexVec

        Dim ic As Integer, myLen As Integer, i1 As Integer, i2 As Integer

        myLen = lag

        Do While myLen > 0.6 * indexVec.Length
            myLen = myLen - 3
        Loop

        ic = 0
        ' Each start offset 0..myLen is a different remainder of the stride. While myLen is at
        ' least 0, every index is therefore written exactly once and ic ends at Length.
        For i1 = 0 To myLen
            For i2 = 0 To indexVec.Length - 1 Step myLen + 1
                If i2 + i1 < indexVec.Length Then
                    indexVec(ic) = i2 + i1
                    ic = ic + 1
                End If
            Next
        Next
    End Function
    ''' <summary>
    ''' Turns the integer step table from getRawDOEtable for nc factors into rows of Double by
    ''' multiplying each entry by steplen. Example: steplen 0.5 turns a row {-1, 0, 2} into {-0.5,
    ''' 0, 1}.
    ''' </summary>
    Private Function getDOEaddTable(ByVal nc As Integer, ByRef doeTable As ArrayList, ByVal steplen As Double) As Boolean
        ' calls getRawDOEtable and does stuf, to get it to work in the class

        Dim i1 As Integer, i2 As Integer
        Dim tmpList As New ArrayList
        Dim tmpTable() As Integer
        Dim tmpTable2() As Double

        ' Clearing comes before the raw table is built, so a failure leaves doeTable empty when
        ' InternalMathError is thrown.
        doeTable.Clear()
        If getRawDOEtable(nc, tmpList) Then
            For i1 = 0 To tmpList.Count - 1
                ' A new array is made for each row because doeTable stores references; reusing one
                ' array would make every row show the last one. Entries past a shorter raw row
                ' stay 0.
                ReDim tmpTable2(0 To nc - 1)
                tmpTable = DirectCast(tmpList.Item(i1), Int32())
                For i2 = 0 To tmpTable.Length - 1
                    tmpTable2(i2) = steplen * tmpTable(i2)
                Next
                doeTable.Add(tmpTable2)
            Next
        Else
            Throw New RMathException(RMathException.ExceptionType.InternalMathError)
        End If

        Return True
    End Function
#End Region

#End Region


End Class
