/*
 * Holds one measured binding curve as parallel arrays of time, concentration, second concentration
 * and response. It fills computed-response arrays from model parameters, either by a closed-form
 * association/dissociation formula, an exponential decay or an adaptive eight-stage Runge–Kutta
 * integration of the one-site rate equation. Points are appended through addXCY, which grows all
 * vectors together, and a model method must run before getY, getSsqr, getOptBI or targetOnlyBI
 * read the computed values. Once setFullDensityXYC registers a dense time grid, those readers
 * interpolate the sparse computed curve onto it first. Parameter-array overloads read values at
 * positions stored by the setKinIx family, so the matching setKinIx must run first.
 */
using System;


namespace rmathmc
{
	internal partial class RIABmath
	{
		#region /*** %%%%% CONSTANTS %%%% ***/
		/// <summary>
		/// Sentinel for a missing measured response; getSsqr, targetOnlyBI and getOptBI skip points
		/// holding exactly this value, since the comparison is exact.
		/// </summary>
		public static double _ISUNDEFINED = -1.234e56;
		/// <summary>
		/// Tolerance for treating two times as equal in calcFullDensityY, and a guard added to the
		/// denominator in the first quicklinpredfw.
		/// </summary>
		public static double _ISZERO = 1.0e-15;

		/***
		 *  for rk56 solver
		 ***/
		public static double _4g75 = 0.0;
		public static double _16g75 = 0.0;
		public static double _5g6 = 0.0;
		public static double _8g3 = 2.0;
		public static double _5g2 = 2.0;
		public static double _165g64 = 2.0;
		public static double _55g6 = 9.0;
		public static double _425g64 = 6.0;
		public static double _85g96 = 0.0;
		public static double _12g5 = 2.0;
		public static double _4015g612 = 6.0;
		public static double _11g36 = 0.0;
		public static double _88g255 = 0.0;
		public static double _8263g15000 = 0.0;
		public static double _124g75 = 1.0;
		public static double _643g680 = 0.0;
		public static double _81g250 = 0.0;
		public static double _2484g10625 = 0.0;
		public static double _3501g1720 = 2.0;
		public static double _300g43 = 6.0;
		public static double _297275g52632 = 5.0;
		public static double _319g2322 = 0.0;
		public static double _24068g84065 = 0.0;
		public static double _3850g26703 = 0.0;
		#endregion /*** %%%%% CONSTANTS %%%% ***/

		#region /*** %%%%% INSTANCE VARIABLES %%%% ***/
		#region /*** %%%%% GENERAL VARIABLES %%%% ***/
		/// <summary>
		/// -1 means empty; after n appends it holds n, serving both as point count for the loops
		/// and as the next write index.
		/// </summary>
		public int sz;
		public bool _vectorsSet;
		/// <summary>
		/// Set by setIntegrationProperties; targetOOrk56 replaces all three with defaults when
		/// _MAXSTEP is not positive.
		/// </summary>
		public double _INITSTEP;
		public double _MAXSTEP;
		public double _TOLERANCE;

		/// <summary>
		/// Parallel per-point arrays of capacity veclength; _c2Values is grown by redimAllVectors
		/// only when asked to include it.
		/// </summary>
		public double[] _xValues;
		public double[] _yValues;
		public double[] _cValues;
		public double[] _c2Values;

		/// <summary>
		/// Written by the target methods; redimAllVectors replaces them with zeroed arrays, so a
		/// model must run again after appending causes growth.
		/// </summary>
		public double[] _calcCValues;
		public double[] _calcyValues;

		/// <summary>
		/// Dense grid copied in by setFullDensityXYC; while _fullDensityIsSet is true the readers
		/// work on _fullDensityLen dense points instead of sz sparse ones.
		/// </summary>
		public double[] _fullDensityXValues;
		public double[] _fullDensityYValues;
		public double[] _fullDensityCValues;

		public double[] _fullDensitycalcYValues;
		public bool _fullDensityIsSet;
		public int _fullDensityLen;

		public RIABmath nextCrv;

		/// <summary>
		/// Current capacity of the point arrays, starting at 1024 and doubled by addXCY.
		/// </summary>
		public int veclength;
		#endregion /*** %%%%% GENERAL VARIABLES %%%% ***/

		#region /*** %%%%% DISASSOCIATION SPECIFIC VARIABLES %%%% ***/
		public int _ktix;

		/// <summary>
		/// Last result of getSsqr.
		/// </summary>
		public double _ssqr;
		#endregion /*** %%%%% DISASSOCIATION SPECIFIC VARIABLES %%%% ***/

		#region /*** %%%%% KD VARIABLES %%%% ***/
		/// <summary>
		/// Positions inside a parameter array, read by the array overloads of the target methods
		/// and set by the setKinIx family.
		/// </summary>
		public int _BIix;
		public int _kaix;
		public int _kdix;
		public int _Bmaxix;
		public int _Bmax2ix;
		public int _Bzeroix;
		public int _nBix;
		public int _volix;
		public int _ka2ix;
		public int _kd2ix;
		public int _s1ix;
		public int _s2ix;
		#endregion /*** %%%%% KD VARIABLES %%%% ***/

		#endregion /*** %%%%% INSTANCE VARIABLES %%%% ***/

		#region /*** %%%%% METHODS %%%% ***/
		#region /*** Calc 1:1 ***/
		#region constructor
		/// <summary>
		/// Starts empty (sz = -1) with room for 1024 points and no dense grid.
		/// </summary>
		public RIABmath()
		{
			sz = -1;
			veclength = 1024;
			_xValues = new double[veclength];
			_yValues = new double[veclength];
			_cValues = new double[veclength];
			_c2Values = new double[veclength];
			_calcCValues = new double[veclength];
			_calcyValues = new double[veclength];
			_fullDensityIsSet = false;
		}
		#endregion constructor


		/// <summary>
		/// Only resets the count; old values stay in the arrays and are overwritten by later
		/// appends.
		/// </summary>
		public void clearXCY()
		{
			sz = -1;
		}

		public bool addXC(double x, double c)
		{
			return true;
		}

		/// <summary>
		/// Appends at index sz (0 when empty) and then increments sz. Growth happens when the write
		/// index reaches veclength−1: with capacity 1024, writing index 1023 first doubles the
		/// arrays to 2048. redimAllVectors reads the old veclength, so veclength is doubled only
		/// after that call.
		/// </summary>
		public bool addXCY(double x, double c1, double c2, double y)
		{
      int a,b,xveclen;
			if (sz < 0)
				b = a = 0;
			else
				a = sz;

			sz = a;
      xveclen = veclength; 
      
			if (a >= veclength-1)
			{
        redimAllVectors(veclength * 2, true);            
				veclength *= 2;
			}

			_xValues[sz] = x;
			_cValues[sz] = c1;
			_c2Values[sz] = c2;
			_yValues[sz] = y;

			++sz;

			return true;
		}

		/// <summary>
		/// Same as the four-value version, but the second concentration is neither written nor
		/// grown.
		/// </summary>
		public bool addXCY(double x, double c, double y)
		{
      int a,b,xveclen;
			if (sz < 0)
				a = b = 0;
			else
				b = sz;

			sz = b;
      xveclen = veclength;

			if (b >= veclength - 1)
			{       
        redimAllVectors(veclength * 2, false);            
				veclength *= 2;
			}

			_xValues[sz] = x;
			_cValues[sz] = c;
			_yValues[sz] = y;

			++sz;

			return true;
		}

		public bool addXYC(double x, double y, double c, double c2)
		{
			addXCY(x, c, c2, y);
			return true;
		}

		public bool addXYC(double x, double y, double c)
		{
			addXCY(x, c, y);
			return true;
		}



		/// <summary>
		/// Returns the first index whose concentration differs exactly from point 0, e.g. 2 for
		/// concentrations 0, 0, 5, 5; returns -1 when all match or fewer than two points exist.
		/// </summary>
		public int getFirstConcChangeIx()
		{
			double[] local_cValues;
			int vecLen,localix;
			double ctest;


			int retVal = -1;

			local_cValues = _cValues;
			ctest = local_cValues[0];

			vecLen = sz;
			for (localix = 1; localix < vecLen; ++localix)
			{
				if (local_cValues[localix] != ctest)
				{
					retVal = localix;
					break;
				}
			}

			return retVal;
		}


		/// <summary>
		/// Moves an interior time only when the new value stays between its neighbours (equality
		/// allowed), so times remain ordered; the first point and out-of-range indexes are rejected
		/// and nothing changes on false.
		/// </summary>
		public bool changeXvalue(int ix, double newTimes)
		{           
			if (ix < 1)
                return false;

            if (ix >= (sz-1))
                return false;

			double[] local_xValues = _xValues;
			if (newTimes > local_xValues[ix+1])
			{
				return false;
			}
			if (newTimes < local_xValues[ix-1])
			{
				return false;
			}
			local_xValues[ix] = newTimes;
			return true;
		}


		/// <summary>
		/// The caller's array must hold sz values, or _fullDensityLen values in dense mode, where
		/// the interpolation is redone on every call.
		/// </summary>
		public void getY(double[] y)
		{
			double[] yold;
			double[] ynew;
			int vLen;
			int lix;

			if (_fullDensityIsSet == false)
			{
				lix = 0;
				vLen = sz;
				if (lix < vLen)
				{
					yold = _calcyValues;
				
					do
					{
						y[lix] = yold[lix] + 0;
						++lix;
					} while (lix < vLen);
				}
			}
			else
			{
				calcFullDensityY();
				lix = 0;
				vLen = _fullDensityLen;
				if (lix < vLen)
				{
					ynew = _fullDensitycalcYValues;

					do
					{
						y[lix] = ynew[lix] + 0;
						++lix;
					} while (lix < vLen);
				}
			}
		}

		/// <summary>
		/// -1.0e308 is the failure marker for both a bad index and dense mode.
		/// </summary>
		public double getY(int n)
		{
			if (_fullDensityIsSet == false)
			{
				if ((n <= sz) && (n > -1))
				{
					return _calcyValues[n];
				}
				else
				{
					return -1.0e308; //index out of range
				}
			}
			else
			{
				return -1.0e308; //must use other method for indexing
			}
		}

		public double getCalcC(int n)
		{
			if ((n <= sz) && (n > -1))
			{
				return _calcCValues[n];
			}
			else
			{
				return -1.0e308; //index out of range
			}
		}

		/// <summary>
		/// Residual sum of squares over points whose measured value is defined. Example: measured
		/// 1, 3 and undefined against computed 1.5, 2, 9 gives 0.25 + 1 = 1.25. Dense mode
		/// interpolates the computed curve first.
		/// </summary>
		public double getSsqr()
		{
            _ssqr = 0;
			int vecLen;
			double yesY;
            double ytemp;
			int ix;

			if (_fullDensityIsSet == true)
			{
                
                calcFullDensityY();
                ix = 0;
				vecLen = _fullDensityLen;
				if (ix < vecLen)
				{
                    do
                    {
                        if (_fullDensityYValues[ix] != _ISUNDEFINED)
                        {
                            ytemp = ((_fullDensitycalcYValues[ix] - _fullDensityYValues[ix]));
                            _ssqr += ytemp * ytemp;
                        }
                        ++ix;
                    } while (ix < vecLen);
				}

			}
			else
			{
				ix = 0;
				vecLen = sz;
				if (ix < vecLen)
				{
					do
					{
						yesY = _yValues[ix];
						if (yesY != _ISUNDEFINED)
						{
							ytemp = yesY - _calcyValues[ix];
							_ssqr += ytemp * ytemp;
						}
						++ix;
					} while (ix < vecLen);
				}
			}			



			return _ssqr;
		}

		public double getUndefinedValue()
		{
			return _ISUNDEFINED;
		}

		/// <summary>
		/// Mean of computed minus measured over points with a defined measurement and positive
		/// concentration, or 0 when none qualify; the do-while body runs once even when sz is 0.
		/// </summary>
		public double getOptBI()
		{
			int ix, n;
			double dBImax = 0.0;
			double retVal;

			double[] bindingSites;

			bindingSites = new double[sz + 3];

			ix = 0;
			n = 0;
			do
			{
				if ((_yValues[ix] != _ISUNDEFINED) && (_cValues[ix] > 0))
				{
					dBImax += (_calcyValues[ix] - _yValues[ix]);
					++n;
				}
				++ix;
			} while (ix < sz);

			
			if (n > 0)
			{
				retVal = dBImax / n;
			}
			else
				retVal = 0;

			return retVal;
		}

		#region /*** SET INTEGRATION PROPERTIES ***/
		public void setIntegrationProperties(double minstep, double maxstep, double tolerance)
		{
			_INITSTEP = minstep;
			_MAXSTEP = maxstep;
			_TOLERANCE = tolerance;
		}

		public void setIntegrationProperties(double initstep, double maxstep)
		{
			_INITSTEP = initstep;
			_MAXSTEP = maxstep;
			if (_TOLERANCE <= 0.0)
				_TOLERANCE = 1e-5;
		}
		#endregion /*** SET INTEGRATION PROPERTIES ***/
		#endregion /*** Calc 1:1 ***/

		#region /*** EVALUATE (targetFunction) ***/

		#region /*** - compute solutions ******/

		/***
		 * one-site binding with Runge Kutta 5(6) integration and adaptive step size
		 *  
		 *  ka unit:	M-1*s-1;
		 *  kd unit:	s-1
		 */

		public bool targetOOrk56(double ka, double kd, double Bmax, double BI)
		{
			// Defaults apply whenever no positive maximum step was configured.
			if (_MAXSTEP <= 0.0)
			{
				_INITSTEP = 1e-9; //default parameters
				_MAXSTEP = 0.04;
				_TOLERANCE = 1e-5;
			}

			double curY = 0.0;
			double lastStep = _MAXSTEP;
			double yStage;
			double k1, k2, k3, k4, k5, k6, k7, k8;
			double k7part, k8part;
			double curConc, oldConc, concDiff;
			double rate;
			double fehler, fehlerAbs, scale, stepsize;
			double[] concChanges;

			int vecIx;
			double x;
			double targetX;
			double h0;
			double tstep;

			//determine initial concentration
			vecIx = 0;
			concChanges = _cValues;

			oldConc = concChanges[0];
			curConc = oldConc;
			// Leading zero-concentration points get zero response and zero computed concentration
			// without integration, and if all remaining points are zero the method returns early;
			// otherwise integration begins at the last of these zero points.
			if (concChanges[0] == 0.0)
			{
				do
				{
					if (concChanges[vecIx + 1] != 0.0)
					{
						break;
					}

					_calcyValues[vecIx] = 0.0;
					_calcCValues[vecIx] = 0.0;
					++vecIx;

					if (vecIx + 1 == sz && concChanges[vecIx] == 0.0)
					{
						_calcyValues[vecIx] = 0.0;
						_calcCValues[vecIx] = 0.0;
						return true;
					}
				} while (_cValues[vecIx] == 0.0);
			}

			// curY starts at 0, so integration from slightly before the first point reaches it
			// with the starting concentration already applied.
			x = _xValues[vecIx] - _MAXSTEP * 2.0; //start a little before the first data point
			do
			{
				targetX = _xValues[vecIx];
				// After a concentration change the step restarts at 1e-11 so the controller can
				// resolve the jump and grow again; otherwise the last accepted step is reused,
				// shortened to land exactly on the next point.
				concDiff = Math.Abs(oldConc - curConc);

				if (concDiff < 1.0e-20)
				{
					h0 = lastStep;
					if (x + lastStep > targetX)
					{
						h0 = targetX - x;
					}
				}
				else
				{
					h0 = 1.0e-11;
				}

				if (x < targetX)
				{
					// curConc is still the previous point's concentration here, so each
					// concentration governs the interval from its point up to the next.
					rate = curConc * ka;
					do
					{
						// Each stage evaluates dy/dt = (Bmax − y)·rate − y·kd at an intermediate
						// state and scales it by h0.
						k1 = ((Bmax - curY) * rate - curY * kd) * h0;
						yStage = k1 / 6.0 + curY;
						k2 = ((Bmax - yStage) * rate - yStage * kd) * h0;
						yStage = k1 * 4.0 / 75.0 + curY + k2 * 16.0 / 75.0;
						k3 = ((Bmax - yStage) * rate - yStage * kd) * h0;
						yStage = k1 * 5.0 / 6.0 + curY - k2 * 8.0 / 3.0 + k3 * 5.0 / 2.0;
						k4 = ((Bmax - yStage) * rate - yStage * kd) * h0;
						yStage = curY - k1 * 165.0 / 64.0 + k2 * 55.0 / 6.0 - k3 * 425.0 / 64.0 + k4 * 85.0 / 96.0;
						k5 = ((Bmax - yStage) * rate - yStage * kd) * h0;
						yStage = k1 * 12.0 / 5.0 + curY - k2 * 8.0 + k3 * 4015.0 / 612.0 - k4 * 11.0 / 36.0 + k5 * 88.0 / 255.0;
						k6 = ((Bmax - yStage) * rate - yStage * kd) * h0;
						yStage = curY - k1 * 8263.0 / 15000.0 + k2 * 124.0 / 75.0 - k3 * 643.0 / 680.0 - k4 * 81.0 / 250.0 + k5 * 2484.0 / 10625.0;
						k7 = ((Bmax - yStage) * rate - yStage * kd) * h0;
						yStage = k1 * 3501.0 / 1720.0 + curY - k2 * 300.0 / 43.0 + k3 * 297275.0 / 52632.0 - k4 * 319.0 / 2322.0 + k5 * 24068.0 / 84065.0 + k7 * 3850.0 / 26703.0;
						k8 = ((Bmax - yStage) * rate - yStage * kd) * h0;

						k7part = k7 * 125.0 / 11592.0;
						k8part = k8 * 43.0 / 616.0;
						// fehler is the gap between the two embedded solutions divided by h0, so
						// the tolerance applies per unit time.
						fehler = (k3 * 125.0 / 17952.0 + k1 / 160.0 - k4 / 144.0 + k5 * 12.0 / 1955.0 + k6 * 3.0 / 44.0 - k7part - k8part) / h0;
						fehlerAbs = Math.Abs(fehler);

						// Step factor example: an error of tolerance/32 gives 0.87·2 = 1.74, and
						// 32·tolerance gives 0.87·0.5 ≈ 0.435.
						scale = Math.Pow(_TOLERANCE / (fehlerAbs + 1e-100), 0.2) * 0.87;

						// Only accepted steps move x and curY; a rejected step is retried from the
						// same point with the smaller h0 computed below.
						if (fehlerAbs < _TOLERANCE)
						{
							curY = k1 * 3.0 / 40.0 + curY + k3 * 875.0 / 2244.0 + k4 * 23.0 / 72.0 + k5 * 264.0 / 1955.0 + k7part + k8part;
							x = h0 + x;
						}

						if (scale < 0.1)
						{
							stepsize = 0.1;
						}
						else if (scale > 4.0)
						{
							stepsize = 4.0;
						}
						else
						{
							stepsize = scale;
						}

						// Growth is limited to ×4 and shrinkage to ×0.1 per step, then capped at
						// _MAXSTEP and clipped to land on the target point.
						h0 = stepsize * h0;
						if (h0 > _MAXSTEP)
						{
							tstep = _MAXSTEP;
						}
						else
						{
							tstep = h0;
						}

						h0 = tstep;
						if (tstep + x > targetX)
						{
							h0 = targetX - x;
						}
						else
						{
							if (tstep < 1.0e-12)
							{
								// lastStep is recorded only for unclipped steps, so a short
								// landing step does not shrink the starting step of the next
								// interval.
								h0 = 1.0e-12;
							}
							lastStep = h0;
						}
					} while (x < targetX);
				}

				oldConc = curConc;
				curConc = _cValues[vecIx];
				// BI is added only to stored output at positive concentration; curY itself never
				// includes it, so the offset does not feed back into the integration.
				if (curConc > 0.0)
				{
					_calcyValues[vecIx] = curY + BI;
				}
				else
				{
					_calcyValues[vecIx] = curY;
				}
				++vecIx;
			} while (vecIx <= sz);

			return true;
		}

		/// <summary>
		/// Reads ka, kd, Bmax and BI at the positions stored by setKinIx.
		/// </summary>
		public bool targetOOrk56(double[] param)
		{
			return targetOOrk56(param[_kaix], param[_kdix], param[_Bmaxix], param[_BIix]);
		}
		#endregion /*** - compute solutions ******/

		#region /*** - targetFunction ******/
		public bool targetOODLrk56(double[] param)
		{
			return targetOODLrk56(param[_kaix], param[_kdix], param[_ktix], param[_Bmaxix], param[_BIix]);
		}

		public bool targetOODLrk45(double[] param)
		{
			return targetOODLrk45(param[_kaix], param[_kdix], param[_ktix], param[_Bmaxix], param[_BIix]);
		}

		/// <summary>
		/// Closed-form curve for one association phase followed by zero-concentration dissociation;
		/// returns false if a second non-zero concentration appears or concentration becomes
		/// non-zero again after the decay started.
		/// </summary>
		public bool targetOOanal(double ka, double kd, double Bmax, double BI)
		{
			// ka unit: M-1*s-1;
			// kd unit: s-1

			double startTime = 0.0;
			double endTime = 0.0;
			int j;
			double conc;
			double time;
			double yval;
			double endY;
			double[] concChanges;
			bool started = false;


			conc = 0.0;
			j = 0;
			endY = 0.0;

			do
			{
				time = _xValues[j];
				if (endY == 0.0)
				{
					concChanges = _cValues;
					if (concChanges[j] == 0.0 && started == false)
					{
						yval = 0.0;
					}
					else
					{
						if (started == false)
						{
							conc = concChanges[j];
							startTime = time;
							started = true;
						}

						if (conc == concChanges[j])
						{
							// Example: ka = 1e5, kd = 1e-3 give kd/ka = 1e-8; at conc = 1e-8 the
							// plateau is Bmax/2 and the exponential rate is 1e-3 + 1e-3 = 2e-3 per
							// second.
							yval = (1 - Math.Exp(-((conc * ka + kd) * (time - startTime)))) * (conc * Bmax / (kd / ka + conc)) + BI;
						}
						else
						{
							if (concChanges[j] != 0.0)
							{
								return false;
							}
							// The end value is stored without BI, so the decay starts from the
							// bound amount alone.
							endTime = time; //time of end conc data point
							yval = (1 - Math.Exp(-((conc * ka + kd) * (time - startTime)))) * (conc * Bmax / (kd / ka + conc));
							endY = yval;
						}
					}
				}
				else
				{
					if (_cValues[j] != 0.0)
					{
						return false;
					}
					yval = Math.Exp(-((time - endTime) * kd)) * endY;
				}

				_calcyValues[j] = yval;
				// During decay the stored concentration stays at the association value.
				_calcCValues[j] = conc;

				++j;
			} while (j < sz);

			return true;
		}

		public bool targetOOanal(double[] param)
		{
			return targetOOanal(param[_kaix], param[_kdix], param[_Bmaxix], param[_BIix]);
		}

		/// <summary>
		/// Pure exponential decay from Bzero measured from the first time point; e.g. kd = 0.01
		/// halves the value after about 69.3 time units.
		/// </summary>
		public bool targetOODanal(double kd, double Bzero)
		{
			int i;
			double x;
			double f0 = _xValues[0];
			double f1;
			i = 0;
			do
			{
				x = _xValues[i];
				f1 = Math.Exp(-(x - f0) * kd);				
				_calcyValues[i] = f1 * Bzero;
				_calcCValues[i] = 0.0;
				++i;
			} while (i <= sz);
			return true;
		}

		public bool targetOODanal(double[] param)
		{
			return targetOODanal(param[_kdix], param[_Bzeroix]);
		}

		public bool targetOODPrk56(double[] param)
		{
			return targetOODPrk56(param[_kaix], param[_kdix], param[_Bmaxix], param[_BIix], param[_nBix], param[_volix]);
		}

		public bool targetOOCMPrk56(double[] param)
		{
			return targetOOCMPrk56(param[_kaix], param[_kdix], param[_ka2ix], param[_kd2ix], param[_s1ix], param[_s2ix], param[_Bmaxix], param[_BIix]);
		}

		public bool targetOOselfCMPrk56(double ka, double kd, double Bmax, double BI)
		{
			return targetOOCMPrk56(ka, kd, ka, kd, 1, 0, Bmax, BI); //self competing model
		}

		public bool targetOOselfCMPrk56(double[] param)
		{
			int kaix = _kaix;
			int kdix = _kdix;
			return targetOOCMPrk56(param[kaix], param[kdix], param[kaix], param[kdix], 1, 0, param[_Bmaxix], param[_BIix]); //self competing model
		}

		public bool targetBivalrk56(double[] param)
		{
			return targetBivalrk56(param[_kaix], param[_kdix], param[_ka2ix], param[_kd2ix], param[_Bmaxix], param[_BIix]);
		}

		public bool targetOTrk56(double[] param)
		{
			return targetOTrk56(param[_kaix], param[_kdix], param[_ka2ix], param[_kd2ix], param[_Bmaxix], param[_Bmax2ix], param[_BIix]);
		}

		public bool targetOTfixQrk56(double[] param)
		{
			return targetOTfixQrk56(param[_kaix], param[_kdix], param[_ka2ix], param[_kd2ix], param[_Bmaxix], param[_Bmax2ix], param[_BIix]);
		}

		public bool targetOOMBrk56(double[] param)
		{
			return targetOOMBrk56(param[_kaix], param[_kdix], param[_ka2ix], param[_kd2ix], param[_Bmaxix], param[_BIix]);
		}


		/// <summary>
		/// Scores a trial offset against already computed values, adding BI only where
		/// concentration is positive, so scanning BI needs no new simulation. Example: computed 2
		/// at positive concentration, measured 2.5, BI 0.3 contributes 0.04.
		/// </summary>
		public double targetOnlyBI(double BI)
		{
			var ssqr = 0.0;
			double ytemp;
			double yesY;
			int ix;
			int vecLen;
			double[] bindingSites;


			bindingSites = new double[sz + 3];

			if (_fullDensityIsSet == true)
			{
                calcFullDensityY();
                ix = 0;
				vecLen = _fullDensityLen;
				if (ix < vecLen)
				{
					do
					{
						if (_fullDensityCValues[ix] > 0)
						{
							ytemp = _fullDensitycalcYValues[ix] + BI;
						}
						else
						{
							ytemp = _fullDensitycalcYValues[ix];
						}
						yesY = _fullDensityYValues[ix];
						if (yesY != _ISUNDEFINED)
						{
							ytemp = ytemp - yesY;
							ssqr += ytemp * ytemp;
						}
						++ix;
					} while (ix < vecLen);
				}
			}
			else
			{
				ix = 0;
				vecLen = sz;
				if (ix < vecLen)
				{
					do
					{
						if (_cValues[ix] > 0)
						{
							ytemp = _calcyValues[ix] + BI;
						}
						else
						{
							ytemp = _calcyValues[ix];
						}
						yesY = _yValues[ix];
						if (yesY != _ISUNDEFINED)
						{
							ytemp = ytemp - yesY;
							ssqr += ytemp * ytemp;
						}
						++ix;
					} while (ix < vecLen);
				}
			}
			return ssqr;
		}
			
		#endregion /*** - targetFunction ******/
		#endregion /*** EVALUATE ***/

		#region /*** SET KINETICS IX ***/
		/// <summary>
		/// Each overload stores only the positions it names; the others keep earlier values, so the
		/// parameter layout must match the overload the target method reads.
		/// </summary>
		public bool setKinIx(int ka1x, int kd1x, int ka2x, int kd2x, int s1x, int s2x, int Bmaxx, int BIx)
		{
			_kaix = ka1x;
			_kdix = kd1x;
			_Bmaxix = Bmaxx;
			_BIix = BIx;
			_ka2ix = ka2x;
			_kd2ix = kd2x;
			_s1ix = s1x;
			_s2ix = s2x;
			return true;
		}

		public bool setKinIx(int kax, int kdx, int Bmaxx, int BIx, int nBx, int volx)
		{
			_kaix = kax;
			_kdix = kdx;
			_Bmaxix = Bmaxx;
			_BIix = BIx;
			_nBix = nBx;
			_volix = volx;
			return true;
		}

		public bool setKinIx(int kax, int kdx, int Bmaxx, int BIx)
		{
			_kaix = kax;
			_kdix = kdx;
			_Bmaxix = Bmaxx;
			_BIix = BIx;
			return true;
		}

		public bool setKinIx(int kax, int kdx, int ktx, int Bmaxx, int BIx)
		{
			_kaix = kax;
			_kdix = kdx;
			_Bmaxix = Bmaxx;
			_BIix = BIx;
			_ktix = ktx;
			return true;
		}

		public bool setKinIx(int kdx, int Bzerox)
		{
			_kdix = kdx;
			_Bzeroix = Bzerox;
			return true;
		}

		public bool setKinIxBival(int ka1x, int kd1x, int ka2x, int kd2x, int Bmaxx, int BIx)
		{
			_kaix = ka1x;
			_kdix = kd1x;
			_Bmaxix = Bmaxx;
			_BIix = BIx;
			_ka2ix = ka2x;
			_kd2ix = kd2x;
			return true;
		}

		public bool setKinIxOT(int ka1x, int kd1x, int ka2x, int kd2x, int Bmaxx, int Bmaxx2, int BIx)
		{
			_kaix = ka1x;
			_kdix = kd1x;
			_Bmaxix = Bmaxx;
			_BIix = BIx;
			_ka2ix = ka2x;
			_kd2ix = kd2x;
			_Bmax2ix = Bmaxx2;
			return true;
		}

		public bool setKinIxRevOT(int ka1x, int kd1x, int ka2Qx, int kd2x, int Bmaxx, int BmaxQx2, int BIx)
		{
			_kaix = ka1x;
			_kdix = kd1x;
			_Bmaxix = Bmaxx;
			_BIix = BIx;
			_ka2ix = ka2Qx;
			_kd2ix = kd2x;
			_Bmax2ix = BmaxQx2;
			return true;
		}


		#endregion /*** SET KINETICS IX ***/

		/// <summary>
		/// Copies each vector through one scratch buffer into a new array of newLength. Loops run
		/// to the current veclength, so this must be called before veclength changes and with
		/// newLength at least that large.
		/// </summary>
		public void redimAllVectors(int newLength, bool includec2)
		{

			double[] oldVec;
			double[] newVec;

			int oldLength = veclength;

			
			// One scratch buffer is reused for x, y, c and optionally c2 in turn.
			oldVec = new double[oldLength + 1];
			int i;
			i = 0;

			if (i < oldLength)
			{
				double[] rt = _xValues;
				
				do
				{
					oldVec[i] = rt[i];
					++i;
				} while (i < veclength);
			}
			_xValues = null;
			newVec = new double[newLength];
			_xValues = newVec;
			var r = 0;
			if (r < veclength)
			{
				double[] lt = newVec;
				do
				{
					lt[r] = oldVec[r];
					++r;
				} while (r < veclength);
			}
			var s = 0;
			if (s < veclength)
			{
				double[] rt = _yValues;
				do
				{
					oldVec[s] = rt[s];
					++s;
				} while (s < veclength);
			}
			_yValues = null;
			newVec = new double[newLength];
			_yValues = newVec;
			var n = 0;
			if (n < veclength)
			{
				double[] lt = newVec;
				do
				{
					lt[n] = oldVec[n];
					++n;
				} while (n < veclength);
			}
			var nextIx = 0;
			if (nextIx < veclength)
			{
				double[] rt = _cValues;
				do
				{
					oldVec[nextIx] = rt[nextIx];
					++nextIx;
				} while (nextIx < veclength);
			}
			_cValues = null;
			newVec = new double[newLength];
			_cValues = newVec;
			i = 0;
			if (i < veclength)
			{
				double[] lt = newVec;
				do
				{
					lt[i] = oldVec[i];
					++i;
				} while (i < veclength);
			}
			if (includec2 == true)
			{
				var nextNewIx = 0;
				if (nextNewIx < veclength)
				{
					double[] rt = _c2Values;
					do
					{
						oldVec[nextNewIx] = rt[nextNewIx];
						++nextNewIx;
					} while (nextNewIx < veclength);
				}
				_c2Values = null;
				newVec = new double[newLength];
				_c2Values = newVec;
				i = 0;
				if (i < veclength)
				{
					double[] lt = newVec;
					do
					{
						lt[i] = oldVec[i];
						++i;
					} while (i < veclength);
				}
			}
			
			// Computed arrays are not copied; they come back zero-filled.
			_calcCValues = null;
			_calcCValues = new double[newLength];
			_calcyValues = null;
			_calcyValues = new double[newLength];

		}

		/// <summary>
		/// Copies the first n values into fresh arrays and switches readers to dense mode until
		/// copyLowToHighDensity clears it.
		/// </summary>
		public bool setFullDensityXYC(double[] fullDensityX, double[] fullDensityY, double[] fullDensityC, int n)
		{
			int i;


			double[] fullDenC = new double[n];
			_fullDensityCValues = fullDenC;
			double[] fullDenY = new double[n];
			_fullDensityYValues = fullDenY;
			double[] fullDenX = new double[n];
			_fullDensityXValues = fullDenX;
			_fullDensitycalcYValues = new double[n];

			i = 0;
			if (i < n)
			{
				double[] cvals;
				double[] yvals;
				double[] xvals = fullDenX;
				yvals = fullDenY;
				cvals = fullDenC;
				do
				{
					xvals[i] = fullDensityX[i];
					yvals[i] = fullDensityY[i];
					cvals[i] = fullDensityC[i];
					++i;
				} while (i < n);
			}

			_fullDensityIsSet = true;
			_fullDensityLen = n;

			return true;
		}

		/// <summary>
		/// Interpolates first, then copies n values into the caller's array.
		/// </summary>
		public void getFullDensityY(double[] fullDensityY, int n)
		{
			double[] calcFY;
			int q;

			calcFullDensityY();
			q = 0;
			if (q < n)
			{
				calcFY = _fullDensitycalcYValues;
				do
				{
					fullDensityY[q] = calcFY[q];
					++q;
				} while (q < n);
			}

		}

		/// <summary>
		/// Linear interpolation of the sparse computed curve onto the dense times; both time series
		/// must be ascending.
		/// </summary>
		public void calcFullDensityY()
		{
			int n, jq;
			double[] xvals;
			double[] xsvals;

			n = 0;
			jq = 0;

			xvals = _fullDensityXValues;
			xsvals = _xValues;
			// Dense times before the first sparse time get 0.
			while ((xvals[n] - xsvals[0]) < 0)
			{
				_fullDensitycalcYValues[n] = 0.0;
				++n;
				if (n >= _fullDensityLen)
					break;
			} //fill with 0 the first few

			if (n < _fullDensityLen)
			{
				do
				{
					xvals = _fullDensityXValues;
					xsvals = _xValues;
					// A dense time matching a sparse time within _ISZERO takes its value directly.
					if (Math.Abs((xvals[n] - xsvals[jq])) < _ISZERO)
					{
						_fullDensitycalcYValues[n] = _calcyValues[jq];
						++n;
					}
					else if ((xvals[n] - xsvals[jq + 1]) < 0.0)
					{
						double[] yvals;
						double szeta;
						// Example: sparse times 0 and 10 with values 2 and 4; dense time 2.5 gives
						// szeta 0.25 and 2·0.75 + 4·0.25 = 2.5.
						szeta = (xvals[n] - xsvals[jq]) / (xsvals[jq + 1] - xsvals[jq]);
						yvals = _calcyValues;
						_fullDensitycalcYValues[n] = yvals[jq] * (1 - szeta) + yvals[jq + 1] * szeta;
						++n;
					}
					else
					{
						// The dense time lies beyond the next sparse time, so the sparse interval
						// moves forward without consuming a dense point.
						++jq;
					}
				} while (n != _fullDensityLen && jq != sz);
			}

			// Dense points left after the sparse range runs out get 0.
			if (n != _fullDensityLen)
			{
				do
				{
					_fullDensitycalcYValues[n] = 0.0;
					++n;
				} while (n < _fullDensityLen);
			}
		}

		/// <summary>
		/// Replaces the sparse series with the dense measured series through addXCY and leaves
		/// dense mode; a target method must run again before readers use computed values.
		/// </summary>
		public void copyLowToHighDensity(bool deleteFDcrvs)
		{
			if (_fullDensityIsSet == false)
			{
                return; //silently exit
			}

			sz = -1;

			int n;
			n = 0;
			if (0 < _fullDensityLen)
			{
				do
				{
					addXCY(_fullDensityXValues[n], _fullDensityCValues[n], _fullDensityYValues[n]);
					++n;
				} while (n < _fullDensityLen);
			}

			_fullDensityIsSet = false;

			if (deleteFDcrvs == true)
			{
				_fullDensityXValues = null;
				_fullDensityCValues = null;
				_fullDensityYValues = null;
			}
		}

		/***
		 * linear predictor over the points after the first one;
		 * returns k and m of the fitted line
		 */

		public unsafe double quicklinpredfw(double* x, double* y, int N, double* k, double* m, double accErr)
		{
			// Fits a least-squares line to points 1..N−1, leaving point 0 out, then measures how
			// well it predicts point 0 relative to y[0]. Returns 4·(x[0]−x[1]) when that error is
			// below accErr/10, x[0]−x[N−2] when below accErr, else -1; also -1 for N < 2 or
			// identical x values. Example: accErr 0.01 and error 0.0005 take the first branch.
			double sx = 0.0;
			double sy = 0.0;

			double ssq, rs, slope, intercept, relErr, Nd, xbar, ybar, dx;
			int i;

			for (i = 1; i < N; ++i)
			{
				sx = x[i] + sx;
				sy = sy + y[i];
			}
			Nd = N - 1;
			xbar = sx / Nd;
			ybar = sy / Nd;
			ssq = 0.0;
			rs = 0.0;
			if (1 < N)
			{
				for (i = 1; i < N; ++i)
				{
					dx = x[i] - xbar;
					ssq = dx * dx + ssq;
					rs = (y[i] - ybar) * dx + rs;
				}

				if (ssq > 0)
				{
					slope = rs / ssq; 
					*k = slope;
					intercept = ybar - slope * xbar;
					*m = intercept;
					relErr = Math.Abs((x[0] * *k + intercept - y[0]) / (_ISZERO + y[0]));
					if (relErr * 10.0 < accErr)
					{
						return (x[0] - x[1]) * 4.0;
					}
					if (relErr < accErr)
					{
						return x[0] - x[N - 2]; //across the entire range of x
					}
					return -1;
				}
			}
			return -1; //vector was too small or bad fit
		}

		/// <summary>
		/// Same fit and test without writing the line out; the returned spans are y differences
		/// instead of x differences.
		/// </summary>
		public unsafe double quicklinpredfw(double* x, double* y, int N, double accErr)
		{
			double sx = 0.0;
			double sy = 0.0;

			double ssq, rs, recK, relErr, Nd, xbar, ybar, dx;
			int i;

			for (i = 1; i < N; ++i)
			{
				sx = x[i] + sx;
				sy = y[i] + sy;
			}
			Nd = N - 1;
			xbar = sx / Nd;
			ybar = sy / Nd;
			ssq = 0.0;
			rs = 0.0;
			if (1 < N)
			{
				for (i = 1; i < N; ++i)
				{
					dx = x[i] - xbar;
					ssq = dx * dx + ssq;
					rs = (y[i] - ybar) * dx + rs;
				}

				if (ssq > 0)
				{
					recK = rs / ssq;
					relErr = Math.Abs((ybar - recK * xbar + x[0] * recK - y[0]) / y[0]);
					if (relErr * 10.0 < accErr)
					{
						return (y[0] - y[1]) * 4.0;
					}
					if (relErr < accErr)
					{
						return y[0] - y[1];
					}
					return -1;
				}
			}
			return -1;
		}

		/// <summary>
		/// Fits a line to the recent window of points and extends past the last time by heuristic
		/// amounts that depend on fit noise and on how close the mean level is to conc and KDD. The
		/// extension is then divided by tc, and *k and *m describe the line used for the
		/// prediction.
		/// </summary>
		public unsafe double ConcPredFwd(double* x, double* y, int N, double* k, double* m, double conc, bool concIsIncreasing, bool forceLinear, double KDD)
		{
			//I: Returns the predicted x-value whenever concentration is changed in a kinetic sequence.
			//O: Predicted time when buffer concentration changes
			//A: Requires pointers as arguments (x, y and N)

			int compLEN, istart, ix, i, count;
			int lowCount = 0;
			double lastX, limitX;
			double du, vx, fx, fz, us6, niceSlope, ybar, stdres;
			double rs, relRs, gwin, tc, predX, predY, ytol, addX;

			lastX = x[N - 1];

			// The window is the last four points plus any earlier ones within 3 time units of the
			// last.
			compLEN = N - 4;
			istart = 4;
			if (istart < N)
			{
				limitX = lastX - 3.0;
				ix = N - 5;

				while (x[ix] > limitX)
				{
					compLEN = ix;
					++istart;
					--ix;
					if (istart >= N)
						break;
				}
			}

			du = 0.0;
			vx = 0.0;
			count = 0;
			if (compLEN < N)
			{
				for (i = compLEN; i < N; ++i)
				{
					du = x[i] + du;
					vx = y[i] + vx;
					// Counts near-zero values in the window; more than two at zero concentration
					// triggers a fixed 3-unit extension below.
					if (y[i] < 1e-30)
					{
						++lowCount; //special case counter for low buffer noise
					}
				}
				count = N - compLEN;
			}

			du = du / count;
			vx = vx / count;
			fx = 0.0;
			fz = 0.0;
			if (compLEN < N)
			{
				for (i = compLEN; i < N; ++i)
				{
					us6 = x[i] - du;
					fx = us6 * us6 + fx;
					fz = (y[i] - vx) * us6 + fz;
				}
				if (fx > 0)
				{
					niceSlope = fz / fx;
					*k = niceSlope;
					ybar = vx - niceSlope * du;
					*m = ybar;
					fx = 0.0;
					for (i = compLEN; i < N; ++i)
					{
						stdres = y[i] - ((*k) * x[i] + ybar);
						fx = stdres * stdres + fx;
					}
					// rs is the RMS residual of the fit; relRs divides it by the window mean vx.
					rs = Math.Sqrt(fx / count);
					relRs = rs / vx;
					// Example: conc 1, vx 0.2, KDD 0.1 give gwin (5 − 0.1)·2 = 9.8, so tc is
					// clamped to 8.
					if (conc > 0)
					{
						gwin = ((conc + 1e-15) / (vx + 1e-15) - 0.1) * 2.0;
						if (vx < KDD * 0.25)
						{
							gwin = (gwin * 4.0 * vx / KDD + 1.0) * 0.5;
						}
					}
					else
					{
						//if concentration is zero, then its just a decay curve
						gwin = (vx + 1e-15) / (KDD * 0.05 + 1e-15);
					}

					if (gwin < 1)
					{
						tc = 1.0;
					}
					else if (gwin > 8.0)
					{
						tc = 8.0;
					}
					else
					{
						tc = gwin;
					}

					predX = lastX;
					if (forceLinear == true)
					{
						predX = (lastX - x[0]) * 1e-3 + predX;
					}

					if (relRs == 0)
					{
						predX = predX + 10.0;
					}
					// These thresholds add up: with x[0] 0, lastX 100 and relRs 0.005, predX
					// becomes 100 + 11 + 33 + 66 = 210.
					if (predX == lastX)
					{
						if (relRs < 1e-1)
						{
							predX = (lastX - x[0]) * 0.11 + predX;
						}
						if (relRs < 3e-2)
						{
							predX = (lastX - x[0]) * 0.33 + predX;
						}
						if (relRs < 1e-2)
						{
							ytol = lastX - x[0];
							predX = ytol * 0.66 + predX;
							if (relRs < 1e-5)
							{
								predX = ytol + predX;
							}
							if (relRs < 1e-6)
							{
								predX = ytol * 5.0 + predX;
							}
							if (relRs < 1e-7)
							{
								predX = ytol * 10.0 + predX;
							}
						}
						if (predX == lastX && vx < KDD * 1e-3) //if we still havent seen anything let's help it...
						{
							*k = 0;
							*m = vx;
							predX = (lastX - x[0]) * 0.2 + predX;
							if (predX > lastX + 3.0)
							{
								predX = lastX + 3.0;
							}
						}
					}

					//another heuristic
					if (predX == lastX && conc == 0)
					{
						// At zero concentration with no extension yet, very small residuals or
						// levels far below KDD add further fractions of the time span.
						if (rs < 1e-13 && vx < 1e-12)
						{
							predX = (lastX - x[0]) * 0.015 + predX;
						}

						if (vx < KDD * 5e-3)
						{
							ytol = lastX - x[0];
							if (ytol * 0.12 > 0.001)
							{
								addX = ytol * 0.2;
							}
							else
							{
								addX = 0.001;
							}
							predX = addX + predX;
						}

						if (rs < 1e-14)
						{
							predX = (lastX - x[0]) * 0.15 + predX;
						}
						if (vx < KDD * 1e-3)
						{
							predX = (lastX - x[0]) * 0.25 + predX;
						}
						if (rs < 1e-15)
						{
							predX = lastX - x[0] + predX;
						}
					}

					// Nothing triggered, so a flat line at the window mean is reported with a
					// minimal step of max(0.1% of span, 1e-5).
					if (predX == lastX) //if we still havent seen anything let's help it...
					{
						*k = 0;
						*m = vx;
						predX = Math.Max((lastX - x[0]) * 1e-3, 1e-5) + predX;
					}
					else if (lowCount > 2 && conc == 0)
					{
						// Several near-zero values at zero concentration: extend 3 units with a
						// zero line.
						predX = predX + 3.0;
						*m = 0.0;
						*k = 0.0;
					}
					else
					{
						// The extension is cut back to where the line reaches conc, or shrunk to
						// 1% when the line heads the wrong way relative to the mean.
						predY = (*k) * predX + (*m);
						if (concIsIncreasing == true)
						{
							if (predY > conc)
							{
								predX = (conc - (*m)) / (*k);
							}
							if (predY < vx * 0.999)
							{
								predX = (predX - lastX) * 0.01 + lastX;
							}
							// Mean already within 0.1% of conc: the change is pushed far ahead
							// with a flat line at conc.
							if (vx > conc * 0.999)
							{
								predX = predX + 3.6e6; //1000 hours
								*m = conc;
								*k = 0;
							}
						}
						else
						{
							if (predY < conc)
							{
								predX = (conc - (*m)) / (*k);
							}
							if (predY > vx * 1.003)
							{
								predX = (predX - lastX) * 0.01 + lastX;
							}
						}
					}

					// Example continued: 210 with tc 8 becomes 100 + 110/8 = 113.75.
					if (predX > lastX)
					{
						predX = (predX - lastX) / tc + lastX;
					}

					return predX;
				}
			}

			*k = 0;
			*m = vx;
			// Window without spread in x: no prediction, the flat mean line is reported.
			return lastX; //the last X value
		}


		#region /*** differential equations of the binding models ***/

		//the differential equations
		public unsafe void fevalOneOneDP(double t, double* Y, double* dY, double ka, double kd, double nB, double vol, double Bmax)
		{
			double dYdtA;
			// Y[0] gains from Y[1]·ka scaled by 1/(6.023e23·vol) times free capacity and loses
			// kd·Y[0]; Y[1] falls by that gain times nB/Bmax.
			dYdtA = Y[1] * ka / 6.023e23 / vol * (Bmax - Y[0]) - kd * Y[0];
			dY[0] = dYdtA;
			dY[1] = -(dYdtA * nB / Bmax);
		}

		public unsafe void fevalOneOneCMP(double t, double* Y, double* dY, double ka1, double kd1, double ka2, double kd2, double conc1, double conc2, double Bmax)
		{
			
			double* pp;
			double res1;
			pp = Y + 1;
			// Both species share the free capacity Bmax − Y[0] − Y[1], each associating at its own
			// rate and concentration.
			res1 = Bmax - *(pp - 1) - *pp;
			dY[0L] = ka1 * conc1 * res1 - *(pp - 1) * kd1;
			*(double*)(dY+1) = ka2 * conc2 * res1 - *pp * kd2;
		}

		public unsafe void fevalBivalent(double t, double* Y, double*  dY, double conc, double ka1, double kd1, double ka2, double kd2, double Bmax)
		{
			double * pp;
		
			double res1;
	
			pp = Y + 1;
			// The Y[2] formation term Y[1]·ka2·Y[0] − Y[2]·kd2 is subtracted from both Y[0] and
			// Y[1] and added to Y[2].
			res1 = conc * ka1;
			dY[0L] = -(res1 * *(pp - 1) - kd1 * *pp) - (*pp * ka2 * *(pp - 1) - *(Y + 2) * kd2 );
			*(double*)(dY + 1) = *(pp - 1) * res1 - kd1 * *pp - (*pp * ka2 * *(pp - 1) - *(Y + 2) * kd2);
			*(double*)(dY + 2) = *pp * ka2 * *(pp - 1) - *(Y + 2) * kd2;
		}
		public unsafe void fevalOneTwo(double t, double* Y, double* dY, double conc, double ka1, double kd1, double ka2, double kd2, double Bmax1, double Bmax2)
		{
			double * pp;
			pp = Y + 1;
			// Two independent sites, each filling toward its own capacity.
			dY[0L] = (Bmax1 - *(pp - 1)) * (conc * ka1) - *(pp - 1) * kd1;
			*(double*)(dY + 1) = (Bmax2 - *pp) * (conc * ka2) - *pp * kd2;
		}

		public unsafe void fevalOneTwoFixQ(double t, double* Y, double* dY, double conc, double ka1, double kd1, double ka2Q, double kd2, double Bmax1, double Bmax1OverBmax2)
		{
			double * pp;
			pp = Y + 1;
			// The second capacity is Bmax1 / Bmax1OverBmax2 (10 and 2 give 5), and its rate is
			// ka1/ka2Q·conc.
			dY[0L] = (Bmax1 - *(pp - 1)) * (conc * ka1) - *(pp - 1) * kd1;
			*(double*)(dY + 1) = (Bmax1 / Bmax1OverBmax2 - *pp) * (ka1 / ka2Q * conc) - *pp * kd2;
		}

		public unsafe void fevalOneOneMB(double t, double* Y, double* dY, double conc, double ka1, double kd1, double ka2, double kd2, double Bmax)
		{
			double * pp;
			pp = Y + 1;
			// Y[0] fills from free capacity Bmax − Y[0] − Y[1] and converts to Y[1] at ka2, while
			// Y[1] returns at kd2.
			dY[0L] = (Bmax - *(pp - 1) - *pp) * (conc * ka1) - *(pp - 1) * kd1 - (*(pp - 1) * ka2 - *pp * kd2);
			*(double*)(dY + 1) = *(pp - 1) * ka2 - *pp * kd2;
		}


		#endregion /*** differential equations of the binding models ***/

		#endregion /*** METHODS ***/
	}
}
