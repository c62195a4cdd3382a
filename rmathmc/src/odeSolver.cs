/*
 * Holds a chain of measured curves and evaluates one chosen kinetic model on all of them for a
 * parameter optimiser. It returns summed squared errors, perturbed objective values and improved
 * baseline values. Setup runs in order: setInitParam fills the parameter, scale and free-index
 * arrays, and addCrv appends a curve. setForLastCrv or a variant and addToLastCrv then describe
 * that newest curve, and setEqType or setIntegrationProperties choose the model. Each evaluation
 * writes the optimiser's free values into param through runparamix, rebuilds scaledParam, then
 * walks from firstCrv to lastCrv through nextCrv so that each curve integrates and reports its
 * error.
 */
using System;

namespace rmathmc
{
    public class odeSolver
    {
        /// <summary>
        /// Number of curves in the chain; only addCrv increases it, and setFirstTimeStart and
        /// getFirstTimeStart require arrays of exactly this length.
        /// </summary>
        public int nCrv;
        /// <summary>
        /// Head and tail of a singly linked chain joined through nextCrv; both stay null until the
        /// first addCrv, so every method that walks the chain or uses lastCrv needs at least one
        /// curve.
        /// </summary>
        RIABmath firstCrv;
        RIABmath lastCrv;
        /// <summary>
        /// Unscaled values of all model parameters, indexed by the positions stored in each curve's
        /// index fields such as _kaix or _BIix.
        /// </summary>
        double[] param;
        double[] scale;
        /// <summary>
        /// Holds scale[i] * param[i], rebuilt at the start of every evaluation; this is the array
        /// the curves receive, so a value of 2.0 with scale 1e-6 reaches the model as 2e-6.
        /// </summary>
        double[] scaledParam;
        /// <summary>
        /// One flag per free parameter, in optimiser order; odeSolveOnce rejects a negative value
        /// for any free parameter whose flag is false.
        /// </summary>
        bool[] allowNegative;
        /// <summary>
        /// Maps position i in the optimiser's vector to a position in param, so runparam[i] always
        /// lands in param[runparamix[i]].
        /// </summary>
        int[] runparamix;
        /// <summary>
        /// Per curve, the cached index of the first point where the concentration changes, shared
        /// by getFirstTimeStart and setFirstTimeStart.
        /// </summary>
        int[] firstConcChangeIx;
        double g;
        /// <summary>
        /// Integration settings that odeSolveOnce copies onto each curve; the constructor's
        /// defaults apply until setIntegrationProperties replaces them.
        /// </summary>
        double _INITSTEP;
        double _MAXSTEP;
        double _TOLERANCE;
        /// <summary>
        /// Selects the model in the switch statements; the initial -1 matches no case, so the
        /// default branch runs until a type is set.
        /// </summary>
        int iEquationType;
        /// <summary>
        /// Number of free parameters, while iNp is the total number of parameters.
        /// </summary>
        int iDf;
        int iNp;
        /// <summary>
        /// Set only by the constructor; when false, the solve methods return 0.0 or false and the
        /// time-start and density methods leave the curves unchanged.
        /// </summary>
        bool licenseOk;
        /// <summary>
        /// Becomes true once firstConcChangeIx has been filled, after which setFirstTimeStart stops
        /// asking the curves for the index and reuses the cached one.
        /// </summary>
        bool firstConcIxStored;
        /// <summary>
        /// Compares the three keys with values derived below and sets the integration defaults:
        /// initial step 1e-9, maximum step 3.0, tolerance 1e-5.
        /// </summary>
        public odeSolver(int key1, int key2, int key3)
        {
            int i;
            int k1, k2, k3;
            k1 = 0;
            k2 = 0;
            k3 = 0;
            // The expected keys are computed by three integer recurrences run fourteen times each
            // rather than stored; all three supplied keys must match for licenseOk to be true.
            for (i = 14; i > 0; i = i - 1)
            {
                k1 = (k1 + 2) * 3;
                k2 = k2 * 4 + 12;
                k3 = (k3 + 3) * 3;
            }
            if ((key1 == k1) && (key2 == k2) && (key3 == k3))
                licenseOk = true;
            else
                licenseOk = false;
            nCrv = 0;
            _INITSTEP = 1e-9;
            _MAXSTEP = 3.0;
            _TOLERANCE = 1e-5;
            iEquationType = -1;
            firstConcIxStored = false;
        }
        /// <summary>
        /// Writes four version numbers, so the caller's array needs at least four entries.
        /// </summary>
        public void mathLibraryVersion(int[] version)
        {
            version[0] = 1;
            version[1] = 2;
            version[2] = 0;
            version[3] = 0;
        }
        /// <summary>
        /// Objective that always uses targetOODLrk45, whatever iEquationType is, and adds every
        /// curve's getSsqr. Unlike odeSolveOnce it applies no sign check and no log penalties, and
        /// it does not copy the step settings onto the curves, which keep whatever they last
        /// received.
        /// </summary>
        public double OODL(double[] inparam)
        {
            RIABmath curCrv;
            int i;
            double dd;
            // Free values must be written into param before scaling, because scaledParam is
            // rebuilt from the whole param array, fixed parameters included.
            if (iDf > 0)
                for (i = 0; i < iDf; i++)
                    param[runparamix[i]] = inparam[i];
            for (i = 0; i < iNp; i++)
                scaledParam[i] = scale[i] * param[i];

            if (licenseOk)
            {
                // The first curve is handled before the loop and the do-while advances before each
                // evaluation, so a chain of one curve is evaluated exactly once.
                curCrv = firstCrv;
                curCrv.targetOODLrk45(scaledParam);
                dd = curCrv.getSsqr() + 0.0;
                if (curCrv != lastCrv)
                    do
                    {
                        curCrv = curCrv.nextCrv;
                        curCrv.targetOODLrk45(scaledParam);
                        dd = curCrv.getSsqr() + dd;
                    } while (curCrv != lastCrv);

                return (dd);
            }
            return (0.0);
        }
        /// <summary>
        /// Main objective: sums each curve's squared error plus small log-distance penalties that
        /// pull rate and capacity parameters toward fixed decades. It returns 1.0E+20 when a free
        /// parameter that may not be negative is below zero.
        /// </summary>
        public double odeSolveOnce(double[] runparam)
        {
            RIABmath curCrv;
            double ssq;
            int i;
            double logStep;

            if (iDf > 0)
            {
                for (i = 0; i < iDf; i++)
                {
                    param[runparamix[i]] = runparam[i];
                    // The sign check runs while values are copied, so entries before the rejected
                    // one are already in param when 1.0E+20 is returned.
                    if (!allowNegative[i])
                        if (runparam[i] < 0.0)
                            return (1.0E+20);
                }
            }
            for (i = 0; i < iNp; i++)
                scaledParam[i] = scale[i] * param[i];

            if (licenseOk)
            {
                curCrv = firstCrv;
                ssq = 0.0;
                do
                {
                    // Settings are pushed onto each curve on every call, so a change through
                    // setIntegrationProperties takes effect at the next evaluation.
                    curCrv._INITSTEP = _INITSTEP; curCrv._MAXSTEP = _MAXSTEP; curCrv._TOLERANCE = _TOLERANCE;
                    // Each term is 1e-5 times the distance in decades from a reference: ka from
                    // 1e4, kd from 1e-3 and Bmax from 1e-6. For example, ka = 1e5, kd = 1e-3 and
                    // Bmax = 1e-6 give logStep = 1e-5 + 0 + 0 = 1e-5. A zero or negative value
                    // makes Math.Log10 return negative infinity or NaN, which then carries into
                    // the total.
                    logStep = Math.Abs(Math.Log10(scaledParam[curCrv._kaix]) - 4.0) * 0.00001 + 0.0;
                    logStep = Math.Abs((-Math.Log10(scaledParam[curCrv._kdix])) - 3.0) * 0.00001 + logStep;
                    logStep = Math.Abs((-Math.Log10(scaledParam[curCrv._Bmaxix])) - 6.0) * 0.00001 + logStep;
                    switch (iEquationType)
                    {
                        // Type 4 adds only the curve's squared error; the logStep just computed is
                        // not used.
                        case 4:
                            curCrv.targetOOrk56(scaledParam);
                            break;
                        case 5:
                            curCrv.targetOODLrk45(scaledParam);
                            // Adds a kt term measured from 1e8, so kt = 1e6 adds 2e-5 on top of
                            // logStep.
                            ssq = Math.Abs(Math.Log10(scaledParam[curCrv._ktix]) - 8.0) * 0.00001 + logStep + ssq;
                            break;
                        case 6:
                            curCrv.targetOODPrk56(scaledParam);
                            ssq = logStep + ssq;
                            break;
                        case 7:
                            curCrv.targetOOCMPrk56(scaledParam);
                            ssq = logStep + ssq;
                            break;
                        case 8:
                            curCrv.targetOOanal(scaledParam);
                            ssq = logStep + ssq;
                            break;
                        case 9:
                            // The analytic dissociation model receives only this curve's scaled kd
                            // and Bzero values.
                            curCrv.targetOODanal(scaledParam[curCrv._kdix], scaledParam[curCrv._Bzeroix]);
                            ssq = logStep + ssq;
                            break;
                        case 10:
                            curCrv.targetBivalrk56(scaledParam);
                            // Adds a second dissociation term measured from 1e-3, so kd2 = 1e-5
                            // adds 2e-5.
                            ssq = Math.Abs(-Math.Log10(scaledParam[curCrv._kd2ix]) - 3.0) * 0.00001 + logStep + ssq;
                            break;
                        case 11:
                            curCrv.targetOTrk56(scaledParam);
                            // Type 11 folds kd2, measured from 1e-4, into logStep and then adds
                            // Bmax2 measured from 1e-6.
                            logStep = Math.Abs(-Math.Log10(scaledParam[curCrv._kd2ix]) - 4.0) * 0.00001 + logStep;
                            ssq = Math.Abs(-Math.Log10(scaledParam[curCrv._Bmax2ix]) - 6.0) * 0.00001 + logStep + ssq;
                            break;
                        case 14:
                            curCrv.targetOOselfCMPrk56(scaledParam);
                            ssq = logStep + ssq;
                            break;
                        case 18:
                            curCrv.targetOOMBrk56(scaledParam);
                            ssq = Math.Abs(-Math.Log10(scaledParam[curCrv._kd2ix]) - 4.0) * 0.00001 + logStep + ssq;
                            break;
                        case 20:
                            curCrv.targetOTfixQrk56(scaledParam);
                            ssq = logStep + ssq;
                            break;
                        // An unlisted type clears the running total on every curve, so the loop
                        // ends holding only the last curve's stored getSsqr, with no new
                        // integration.
                        default:
                            ssq = 0.0;
                            break;
                    }
                    // getSsqr is read after the model call, so it reflects the integration just
                    // done with scaledParam.
                    ssq = curCrv.getSsqr() + ssq;
                    // Ending at lastCrv limits the loop to the curves added through addCrv.
                    if (curCrv == lastCrv)
                        break;
                    curCrv = curCrv.nextCrv;
                } while (1 == 1);
                return (ssq);
            }

            return (0.0);
        }
        /// <summary>
        /// For each free parameter, perturbs its value, evaluates the objective over all curves,
        /// stores that total in derivative[i] and then restores the value. No difference or
        /// division is taken here: derivative[i] holds the objective at the perturbed point.
        /// Returns false without a licence.
        /// </summary>
        public bool odeSolveDerivative(double[] runparam, double[] derivative, double derivativeMultStep, double derivativeAddStep)
        {
            RIABmath curCrv;
            int i, j, ii;
            double ssq, currBI;
            bool usingBI;
            bool firstIsProcessed = false;

            if (iDf > 0)
            {
                for (i = 0; i < iDf; i++)
                    param[runparamix[i]] = runparam[i];
            }
            for (i = 0; i < iNp; i++)
                scaledParam[i] = scale[i] * param[i];

            if (licenseOk)
            {
                for (i = 0; i < iDf; i++)
                {
                    // The step is relative plus absolute: with derivativeMultStep 0.001 and
                    // derivativeAddStep 1e-10, a value of 2.0 becomes 2.0 * 1.001 + 1e-10 =
                    // 2.0020000001.
                    ssq = derivativeMultStep;
                    ssq = ssq + 1.0;
                    j = runparamix[i];
                    currBI = param[j];
                    param[j] = param[j] * ssq + derivativeAddStep;
                    j = runparamix[i];
                    // This write changes the scaled vector that every curve receives.
                    scaledParam[j] = scale[j] * param[j];
                    curCrv = firstCrv;

                    usingBI = false;
                    ii = runparamix[i];
                    // Finds the first curve whose BI index is this parameter; if none matches, the
                    // walk stops at lastCrv and the check below leaves usingBI false.
                    while ((curCrv._BIix != ii) && (curCrv != lastCrv))
                        curCrv = curCrv.nextCrv;
                    if (curCrv._BIix == ii)
                        usingBI = true;

                    // For type 5 with a BI parameter, all curves are integrated once with the
                    // perturbed vector so their stored errors are current. Consecutive BI
                    // parameters skip this pass, and any other parameter clears the flag so that
                    // the next BI parameter integrates again.
                    if (usingBI && (iEquationType == 5)) /*optimize BI special*/
                    {
                        if (!firstIsProcessed)
                        {
                            curCrv = firstCrv;
                            curCrv.targetOODLrk45(scaledParam);
                            if (curCrv != lastCrv)
                                do
                                {
                                    curCrv = curCrv.nextCrv;
                                    curCrv.targetOODLrk45(scaledParam);
                                } while (curCrv != lastCrv);
                            firstIsProcessed = true;
                        }
                    }
                    else
                        firstIsProcessed = false;

                    curCrv = firstCrv;
                    ssq = 0.0;
                    do
                    {
                        // No logStep terms are added in this loop, unlike odeSolveOnce.
                        switch (iEquationType)
                        {
                            case 4:
                                curCrv.targetOOrk56(scaledParam);
                                ssq = curCrv.getSsqr() + ssq;
                                break;
                            case 5:
                                // Type 5 adds a kt penalty only above 1e10: kt = 1e12 adds (12 -
                                // 10) * 0.10 = 0.2, and kt = 1e9 adds nothing.
                                ssq = Math.Max(Math.Log10(scaledParam[curCrv._ktix]) - 10.0, 0.0) * 0.10 + ssq;
                                if (usingBI)
                                {
                                    j = runparamix[i];
                                    if (curCrv._BIix == j)
                                    {
                                        // Only the curve that owns this BI parameter is
                                        // re-evaluated, through targetOnlyBI with the unscaled
                                        // shift param[j] - currBI; the other curves reuse the
                                        // error stored by an earlier integration.
                                        ssq = curCrv.targetOnlyBI(param[j] - currBI) + ssq;
                                        break;
                                    }
                                    else
                                    {
                                        ssq = curCrv.getSsqr() + ssq;
                                        break;
                                    }
                                }
                                else
                                {
                                    curCrv.targetOODLrk45(scaledParam);
                                    ssq = curCrv.getSsqr() + ssq;
                                    break;
                                }
                            case 6:
                                curCrv.targetOODPrk56(scaledParam);
                                ssq = curCrv.getSsqr() + ssq;
                                break;
                            case 7:
                                curCrv.targetOOCMPrk56(scaledParam);
                                ssq = curCrv.getSsqr() + ssq;
                                break;
                            case 8:
                                curCrv.targetOOanal(scaledParam);
                                ssq = curCrv.getSsqr() + ssq;
                                break;
                            case 9:
                                curCrv.targetOODanal(scaledParam[curCrv._kdix], scaledParam[curCrv._Bzeroix]);
                                ssq = curCrv.getSsqr() + ssq;
                                break;
                            case 10:
                                curCrv.targetBivalrk56(scaledParam);
                                ssq = curCrv.getSsqr() + ssq;
                                break;
                            case 11:
                                curCrv.targetOTrk56(scaledParam);
                                ssq = curCrv.getSsqr() + ssq;
                                break;
                            case 14:
                                curCrv.targetOOselfCMPrk56(scaledParam);
                                ssq = curCrv.getSsqr() + ssq;
                                break;
                            case 18:
                                curCrv.targetOOMBrk56(scaledParam);
                                ssq = curCrv.getSsqr() + ssq;
                                break;
                            case 20:
                                curCrv.targetOTfixQrk56(scaledParam);
                                ssq = curCrv.getSsqr() + ssq;
                                break;
                            default:
                                ssq = 0.0;
                                break;
                        }
                        if (curCrv == lastCrv)
                            break;
                        curCrv = curCrv.nextCrv;
                    } while (1 == 1);
                    // Restoring both param and scaledParam before the next parameter keeps the
                    // perturbations separate, so each total reflects a change in parameter i
                    // alone.
                    j = runparamix[i];
                    param[j] = currBI;
                    scaledParam[j] = scale[j] * param[j];
                    derivative[i] = ssq;
                }
                return (true);
            }
            return (false);
        }
        /// <summary>
        /// Tries to improve the baseline parameters: after one full evaluation, each free parameter
        /// used as BI by exactly one curve is moved using that curve's getOptBI result. The moved
        /// vector is kept in outparam only if its total is lower; otherwise outparam is reset to
        /// runparam and the first total is returned.
        /// </summary>
        public double odeBIoptimize(double[] runparam, double[] outparam)
        {
            int i;
            RIABmath curCrv;
            int j, k;
            int ii;
            double ssq, ssqs, newValue, x;
            int optIx = 0;

            if (iDf > 0)
                for (i = 0; i < iDf; i++)
                    param[runparamix[i]] = runparam[i];
            for (i = 0; i < iNp; i++)
                scaledParam[i] = scale[i] * param[i];

            // getOptBI is read only after this pass, so each curve's value comes from the
            // evaluation at runparam.
            ssq = odeSolveOnce(runparam);

            for (i = 0; i < iDf; i++)
            {
                outparam[i] = runparam[i];
                curCrv = firstCrv;
                j = 0;
                ii = 0;
                // Counts the curves using this parameter as BI in j and keeps the position of the
                // last match in optIx, counting from zero at firstCrv.
                do
                {
                    /*found a BIx and its value was optimized*/
                    if (runparamix[i] == curCrv._BIix)
                    {
                        j = j + 1;
                        optIx = ii;
                    }
                    if (curCrv == lastCrv)
                        break;
                    curCrv = curCrv.nextCrv;
                    ii = ii + 1;
                } while (1 == 1);
                // A parameter that several curves share, or that no curve uses, keeps its input
                // value.
                if (j == 1)
                {
                    x = scaledParam[runparamix[i]];
                    curCrv = firstCrv;
                    if (optIx > 0)
                        for (k = optIx; k > 0; k--)
                            curCrv = curCrv.nextCrv;
                    newValue = curCrv.getOptBI();
                    outparam[i] = (x - newValue) / scale[runparamix[i]];
                }
            }
            // A shifted value that fails the sign check scores 1.0E+20, so it is not kept unless
            // the first total was at least as large.
            ssqs = odeSolveOnce(outparam);
            if (ssqs < ssq)
                return (ssqs);
            for (i = 0; i < iDf; i++)
                outparam[i] = runparam[i];

            return (ssq);
        }
        /// <summary>
        /// Appends a fresh curve at the tail; setForLastCrv, addToLastCrv and addFDToLastCrv all
        /// act on this newest curve, so each curve is set up right after its addCrv. Always returns
        /// true.
        /// </summary>
        public bool addCrv()
        {
            RIABmath newCrv;
            int i;
            newCrv = new RIABmath();
            if (nCrv == 0)
            {
                firstCrv = newCrv;
            }
            else
                lastCrv.nextCrv = newCrv;
            lastCrv = newCrv;
            i = nCrv + 1;
            nCrv = i;
            // The cache is reallocated with one zeroed slot per curve, which discards indices
            // stored for earlier curves.
            firstConcChangeIx = new int[i];
            return (true);
        }
        /// <summary>
        /// Moves each curve's first concentration-change time to newTimeStart[i], in chain order.
        /// Returns false for a length other than nCrv or when a curve's changeXvalue fails, and
        /// curves before the failing one keep their new values. Without a licence nothing changes
        /// and true is returned.
        /// </summary>
        public bool setFirstTimeStart(double[] newTimeStart)
        {
            RIABmath curCrv;
            int i;

            curCrv = firstCrv;
            if (newTimeStart.GetLength(0) != nCrv)
                return (false);
            if (licenseOk)
            {
                // The indices are read from the curves only once and then reused, so later calls
                // target the same point even after its time has moved.
                if (!firstConcIxStored)
                {
                    firstConcChangeIx[0] = curCrv.getFirstConcChangeIx();
                    i = 1;
                    if (curCrv != lastCrv)
                        do
                        {
                            curCrv = curCrv.nextCrv;
                            firstConcChangeIx[i] = curCrv.getFirstConcChangeIx();
                            i = i + 1;
                        } while (curCrv != lastCrv);
                    firstConcIxStored = true;
                    curCrv = firstCrv;
                }
                i = 0;
                // Each loop pass advances to the next curve and then applies its change in the
                // condition, so every curve is changed once and the method returns true right
                // after lastCrv succeeds.
                if (curCrv.changeXvalue(firstConcChangeIx[0], newTimeStart[0]))
                    do
                    {
                        i = i + 1;
                        if (curCrv == lastCrv)
                            return (true);
                        curCrv = curCrv.nextCrv;
                    } while (curCrv.changeXvalue(firstConcChangeIx[i], newTimeStart[i]));
                return (false);
            }
            return (true);
        }
        /// <summary>
        /// For each curve, reports the x values just before, at and just after the first
        /// concentration change. That index must lie between 1 and the second-to-last point, or the
        /// array reads throw IndexOutOfRangeException. Only TimeStart's length is checked, so the
        /// other two arrays also need nCrv entries. It refreshes and marks the cached indices,
        /// which setFirstTimeStart then reuses.
        /// </summary>
        public bool getFirstTimeStart(double[] TimeStartBefore, double[] TimeStart, double[] TimeStartAfter)
        {
            RIABmath curCrv;
            int i, j;
            double[] k;

            curCrv = firstCrv;
            if (TimeStart.GetLength(0) != nCrv)
                return (false);
            if (licenseOk)
            {
                firstConcChangeIx[0] = curCrv.getFirstConcChangeIx();
                j = firstConcChangeIx[0];
                k = curCrv._xValues;
                TimeStartBefore[0] = k[j - 1];
                TimeStart[0] = k[j];
                TimeStartAfter[0] = k[j + 1];
                i = 1;
                if (curCrv != lastCrv)
                    do
                    {
                        curCrv = curCrv.nextCrv;
                        firstConcChangeIx[i] = curCrv.getFirstConcChangeIx();
                        j = firstConcChangeIx[i];
                        k = curCrv._xValues;
                        TimeStartBefore[i] = k[j - 1];
                        TimeStart[i] = k[j];
                        TimeStartAfter[i] = k[j + 1];
                        i = i + 1;
                    } while (curCrv != lastCrv);
                firstConcIxStored = true;
            }
            return (true);
        }
        /// <summary>
        /// Each overload records, for the newest curve, which positions of param and scaledParam
        /// hold its model's parameters. All of them need a curve from addCrv; with none, lastCrv is
        /// null and the assignment throws NullReferenceException. This form sets only kd and Bzero,
        /// the values type 9 reads.
        /// </summary>
        public bool setForLastCrv(int kdx, int Bzerox)
        {
            RIABmath curCrv;
            curCrv = lastCrv;
            curCrv._kdix = kdx;
            curCrv._Bzeroix = Bzerox;
            return (true);
        }
        /// <summary>
        /// Sets the ka, kd, Bmax and BI positions that the penalty terms and the BI handling read.
        /// </summary>
        public bool setForLastCrv(int kax, int kdx, int Bmaxx, int BIx)
        {
            RIABmath curCrv;
            curCrv = lastCrv;
            curCrv._kaix = kax;
            curCrv._kdix = kdx;
            curCrv._Bmaxix = Bmaxx;
            curCrv._BIix = BIx;
            return (true);
        }
        /// <summary>
        /// Also sets the kt position that type 5 penalises and uses for its kt term.
        /// </summary>
        public bool setForLastCrv(int kax, int kdx, int ktx, int Bmaxx, int BIx)
        {
            RIABmath curCrv;
            curCrv = lastCrv;
            curCrv._kaix = kax;
            curCrv._kdix = kdx;
            curCrv._Bmaxix = Bmaxx;
            curCrv._BIix = BIx;
            curCrv._ktix = ktx;
            return (true);
        }
        /// <summary>
        /// Two-site form that adds the ka2 and kd2 positions plus the s1 and s2 positions.
        /// </summary>
        public bool setForLastCrv(int ka1x, int kd1x, int ka2x, int kd2x, int s1x, int s2x, int Bmaxx, int BIx)
        {
            RIABmath curCrv;
            curCrv = lastCrv;
            curCrv._kaix = ka1x;
            curCrv._kdix = kd1x;
            curCrv._Bmaxix = Bmaxx;
            curCrv._BIix = BIx;
            curCrv._ka2ix = ka2x;
            curCrv._kd2ix = kd2x;
            curCrv._s1ix = s1x;
            curCrv._s2ix = s2x;
            return (true);
        }
        /// <summary>
        /// Also sets the _nBix and _volix positions.
        /// </summary>
        public bool setForLastCrv(int kax, int kdx, int Bmaxx, int BIx, int nBx, int volx)
        {
            RIABmath curCrv;

            curCrv = lastCrv;
            curCrv._kaix = kax;
            curCrv._kdix = kdx;
            curCrv._Bmaxix = Bmaxx;
            curCrv._BIix = BIx;
            curCrv._nBix = nBx;
            curCrv._volix = volx;

            return (true);
        }
        /// <summary>
        /// Sets the two-site positions without s1 and s2; the kd2 position feeds the type 18
        /// penalty measured from 1e-4.
        /// </summary>
        public bool setForLastCrvBivalOOMB(int ka1x, int kd1x, int ka2x, int kd2x, int Bmaxx, int BIx)
        {
            RIABmath curCrv;
            curCrv = lastCrv;
            curCrv._kaix = ka1x;
            curCrv._kdix = kd1x;
            curCrv._Bmaxix = Bmaxx;
            curCrv._BIix = BIx;
            curCrv._ka2ix = ka2x;
            curCrv._kd2ix = kd2x;
            return (true);
        }
        /// <summary>
        /// Also sets the Bmax2 position, which type 11 penalises from 1e-6.
        /// </summary>
        public bool setForLastCrvOT(int ka1x, int kd1x, int ka2x, int kd2x, int Bmaxx, int Bmaxx2, int BIx)
        {
            RIABmath curCrv;
            curCrv = lastCrv;
            curCrv._kaix = ka1x;
            curCrv._kdix = kd1x;
            curCrv._Bmaxix = Bmaxx;
            curCrv._BIix = BIx;
            curCrv._ka2ix = ka2x;
            curCrv._kd2ix = kd2x;
            curCrv._Bmax2ix = Bmaxx2;
            return (true);
        }
        /// <summary>
        /// Stores the ka2Qx and BmaxQx2 positions in the same fields that hold ka2 and Bmax2 for
        /// the other models.
        /// </summary>
        public bool setForLastCrvRevOT(int ka1x, int kd1x, int ka2Qx, int kd2x, int Bmaxx, int BmaxQx2, int BIx)
        {
            RIABmath curCrv;
            curCrv = lastCrv;
            curCrv._kaix = ka1x;
            curCrv._kdix = kd1x;
            curCrv._Bmaxix = Bmaxx;
            curCrv._BIix = BIx;
            curCrv._ka2ix = ka2Qx;
            curCrv._kd2ix = kd2x;
            curCrv._Bmax2ix = BmaxQx2;
            return (true);
        }
        /// <summary>
        /// Stores the model type and the step settings; only odeSolveOnce copies the settings onto
        /// the curves.
        /// </summary>
        public bool setIntegrationProperties(int EqType, double minstep, double maxstep, double tolerance)
        {
            iEquationType = EqType;
            _INITSTEP = minstep;
            _MAXSTEP = maxstep;
            _TOLERANCE = tolerance;
            return (true);
        }
        /// <summary>
        /// Changes only the model type and keeps the current step settings.
        /// </summary>
        public bool setEqType(int EqType)
        {
            iEquationType = EqType;
            return (true);
        }
        /// <summary>
        /// Must run before any evaluation, since the solve methods index param, scale and
        /// runparamix. initparam and inscale need nPm entries, runparamx and allowNeg need nDf, and
        /// each runparamx value must be below nPm. A second call replaces all the arrays.
        /// </summary>
        public bool setInitParam(double[] initparam, double[] inscale, int nPm, int[] runparamx, bool[] allowNeg, int nDf)
        {
            int i;

            param = new double[nPm];
            scale = new double[nPm];
            scaledParam = new double[nPm];
            runparamix = new int[nDf];
            allowNegative = new bool[nDf];
            for (i = 0; i < nPm; i++)
            {
                param[i] = initparam[i];
                scale[i] = inscale[i];
            }
            iNp = nPm;
            for (i = 0; i < nDf; i++)
            {
                runparamix[i] = runparamx[i];
                allowNegative[i] = allowNeg[i];
            }
            iDf = nDf;
            return (true);
        }
        /// <summary>
        /// Copies the current unscaled values and scales out; the count comes from iNp, not nPm, so
        /// the outputs need iNp entries, and nothing is copied before setInitParam.
        /// </summary>
        public bool getInitParam(double[] initparam, double[] inscale, int nPm)
        {
            int i;
            if (iNp > 0)
                for (i = 0; i < iNp; i++)
                {
                    initparam[i] = param[i];
                    inscale[i] = scale[i];
                }
            return (true);
        }
        /// <summary>
        /// Hands the full-density x, y and concentration arrays to the newest curve.
        /// </summary>
        public bool addFDToLastCrv(double[] xFullDensity, double[] yFullDensity, double[] cFullDensity, int n)
        {
            lastCrv.setFullDensityXYC(xFullDensity, yFullDensity, cFullDensity, n);
            return (true);
        }
        /// <summary>
        /// Appends n points with two concentration columns to the newest curve after setting sz to
        /// -1; addXCY takes the concentrations before y, the reverse of this method's argument
        /// order.
        /// </summary>
        public bool addToLastCrv(double[] x, double[] y, double[] c1, double[] c2, int n)
        {
            int i;
            lastCrv.sz = -1;
            if (n > 0)
                for (i = 0; i < n; i++)
                    lastCrv.addXCY(x[i], c1[i], c2[i], y[i]);
            return (true);
        }
        public bool addToLastCrv(double[] x, double[] y, double[] c, int n)
        {
            int i;
            lastCrv.sz = -1;
            if (n > 0)
                for (i = 0; i < n; i++)
                    lastCrv.addXCY(x[i], c[i], y[i]);
            return (true);
        }
        /// <summary>
        /// Copies the y values of curve n into yout, counting from zero at firstCrv: n = 0 gives
        /// the first curve and n = 2 the third, so n must be below nCrv.
        /// </summary>
        public bool getCrvY(double[] yout, int n)
        {
            int i;
            RIABmath curCrv;

            curCrv = firstCrv;
            if (n > 0)
                for (i = n; i > 0; i = i - 1)
                    curCrv = curCrv.nextCrv;
            curCrv.getY(yout);
            return (true);
        }
        public bool getCrvC(double[] cout, int n)
        {
            return (true);
        }
        /// <summary>
        /// Calls copyLowToHighDensity(false) on every curve in chain order, and only when licensed.
        /// </summary>
        public void LowToHighDensity()
        {
            RIABmath curCrv;

            curCrv = firstCrv;
            if (licenseOk)
            {
                curCrv.copyLowToHighDensity(false);
                if (curCrv != lastCrv)
                    do
                    {
                        curCrv = curCrv.nextCrv;
                        curCrv.copyLowToHighDensity(false);
                    } while (curCrv != lastCrv);

            }
        }
        /* auxiliary methods for debugging */
        public double getUndefinedValue()
        {
            RIABmath curCrv;
            double ret;
            curCrv = new RIABmath();
            // Reads the static field, so no curve needs to be in the chain.
            ret = RIABmath._ISUNDEFINED;
            return (ret);
        }
        /// <summary>
        /// Each debug method builds a standalone curve that is never linked into the chain, sets
        /// its step settings and runs one of its tests; none of them checks the licence. The DL, DP
        /// and OO tests take the initial step as an argument, while the later tests reuse this
        /// solver's _INITSTEP.
        /// </summary>
        public void debugTestIntegrator_DL(int n, double tol, double initst)
        {
            RIABmath curCrv;
            curCrv = new RIABmath();
            curCrv._INITSTEP = initst;
            curCrv._MAXSTEP = 10.0;
            curCrv._TOLERANCE = tol;
            curCrv.testIntegratorDL(n);
        }
        public void debugTestIntegrator_DP(int n, double tol, double initst)
        {
            RIABmath curCrv;
            curCrv = new RIABmath();
            curCrv._INITSTEP = initst;
            curCrv._MAXSTEP = 10.0;
            curCrv._TOLERANCE = tol;
            curCrv.testIntegratorDP(n);
        }
        public void debugTestIntegrator_OO(int n, double tol, double initst, bool useI)
        {
            RIABmath curCrv;
            curCrv = new RIABmath();
            curCrv._INITSTEP = initst;
            curCrv._MAXSTEP = 10.0;
            curCrv._TOLERANCE = tol;
            curCrv.testIntegratorOO(n, useI);
        }
        /// <summary>
        /// Sets no step settings before running its test.
        /// </summary>
        public void debugTestIntegrator_OOD(int n)
        {
            RIABmath curCrv;
            curCrv = new RIABmath();
            curCrv.testIntegratorOOd(n);
        }
        public void debugTestIntegrator_BV(int n, double tol)
        {
            RIABmath curCrv;
            curCrv = new RIABmath();
            curCrv._INITSTEP = _INITSTEP;
            curCrv._MAXSTEP = 10.0;
            curCrv._TOLERANCE = tol;
            curCrv.testIntegratorBV(n);
        }
        public void debugTestIntegrator_CMP(int n, double tol)
        {
            RIABmath curCrv;
            curCrv = new RIABmath();
            curCrv._INITSTEP = _INITSTEP;
            curCrv._MAXSTEP = 10.0;
            curCrv._TOLERANCE = tol;
            curCrv.testIntegratorCMP(n);
        }
        public void debugTestIntegrator_OT(int n, double tol)
        {
            RIABmath curCrv;
            curCrv = new RIABmath();
            curCrv._INITSTEP = _INITSTEP;
            // The maximum step differs per test: 10.0 for most, 11.0 here, 18.0 for OOMB and 20.0
            // for the fixed-Q test.
            curCrv._MAXSTEP = 11.0;
            curCrv._TOLERANCE = tol;
            curCrv.testIntegratorOT(n);
        }
        public void debugTestIntegrator_OOMB(int n, double tol)
        {
            RIABmath curCrv;
            curCrv = new RIABmath();
            curCrv._INITSTEP = _INITSTEP;
            curCrv._MAXSTEP = 18.0;
            curCrv._TOLERANCE = tol;
            curCrv.testIntegratorOOMB(n);
        }
        public void debugTestIntegrator_OTfixQ(int n)
        {
            RIABmath curCrv;
            curCrv = new RIABmath();
            curCrv._INITSTEP = _INITSTEP;
            curCrv._MAXSTEP = 20.0;
            // The tolerance is fixed at 1e-5 here rather than taken as an argument.
            curCrv._TOLERANCE = 1e-5;
            curCrv.testIntegratorRevOT(n);
        }
    }
}
