/*
 * The remaining kinetic models of RIABmath: mass transport (DL), depletion (DP), competition,
 * bivalent analyte, one-to-two, reverse one-to-two with ratios and the two-state model. All of them
 * integrate their rate equations with the adaptive stepping of targetOOrk56, generalised to a state
 * vector, and fill _calcyValues and _calcCValues the same way. The testIntegrator methods run each
 * model on a test curve of its own and print how far it lies from its one-to-one limit.
 */
using System;

namespace rmathmc
{
	internal partial class RIABmath
	{
		#region /*** %%%%% CONSTANTS %%%% ***/
		/// <summary>
		/// Avogadro's number as the depletion model uses it.
		/// </summary>
		public static double _AVOGADRO = 6.023e23;

		/***
		 *  stage coefficients as exact fractions: the eight-stage 5(6) scheme of targetOOrk56
		 *  and the Cash–Karp 4(5) pair; the last two rows hold the solution weights and the
		 *  weights of the embedded difference
		 ***/
		static readonly double[][] _rk56 = {
			new double[] { 1.0 / 6.0 },
			new double[] { 4.0 / 75.0, 16.0 / 75.0 },
			new double[] { 5.0 / 6.0, -8.0 / 3.0, 5.0 / 2.0 },
			new double[] { -165.0 / 64.0, 55.0 / 6.0, -425.0 / 64.0, 85.0 / 96.0 },
			new double[] { 12.0 / 5.0, -8.0, 4015.0 / 612.0, -11.0 / 36.0, 88.0 / 255.0 },
			new double[] { -8263.0 / 15000.0, 124.0 / 75.0, -643.0 / 680.0, -81.0 / 250.0, 2484.0 / 10625.0, 0.0 },
			new double[] { 3501.0 / 1720.0, -300.0 / 43.0, 297275.0 / 52632.0, -319.0 / 2322.0, 24068.0 / 84065.0, 0.0, 3850.0 / 26703.0 },
			new double[] { 3.0 / 40.0, 0.0, 875.0 / 2244.0, 23.0 / 72.0, 264.0 / 1955.0, 0.0, 125.0 / 11592.0, 43.0 / 616.0 },
			new double[] { 1.0 / 160.0, 0.0, 125.0 / 17952.0, -1.0 / 144.0, 12.0 / 1955.0, 3.0 / 44.0, -125.0 / 11592.0, -43.0 / 616.0 }
		};
		static readonly double[][] _rkck45 = {
			new double[] { 1.0 / 5.0 },
			new double[] { 3.0 / 40.0, 9.0 / 40.0 },
			new double[] { 3.0 / 10.0, -9.0 / 10.0, 6.0 / 5.0 },
			new double[] { -11.0 / 54.0, 5.0 / 2.0, -70.0 / 27.0, 35.0 / 27.0 },
			new double[] { 1631.0 / 55296.0, 175.0 / 512.0, 575.0 / 13824.0, 44275.0 / 110592.0, 253.0 / 4096.0 },
			new double[] { 37.0 / 378.0, 0.0, 250.0 / 621.0, 125.0 / 594.0, 0.0, 512.0 / 1771.0 },
			new double[] { 37.0 / 378.0 - 2825.0 / 27648.0, 0.0, 250.0 / 621.0 - 18575.0 / 48384.0, 125.0 / 594.0 - 13525.0 / 55296.0, -277.0 / 14336.0, 512.0 / 1771.0 - 1.0 / 4.0 }
		};
		#endregion /*** %%%%% CONSTANTS %%%% ***/

		#region /*** %%%%% METHODS %%%% ***/

		#region /*** - integrator ******/
		/// <summary>
		/// Rate equations of one model: dY from Y at concentration c and second concentration c2.
		/// </summary>
		unsafe delegate void rateFunction(double* Y, double* dY, double c, double c2);

		/// <summary>
		/// Integrates a model exactly as targetOOrk56 steps through time and concentration, with
		/// the state Y (starting values given) in place of curY. The error is the largest embedded
		/// difference of the first nErr components, per unit time. The stored output is the sum of
		/// weight[k]·Y[k], plus BI at positive concentration; _calcCValues gets calcC of the state
		/// or, without one, the point's concentration. onConc runs whenever the interval
		/// concentration is set or changes, so a model can reset part of its state there.
		/// </summary>
		unsafe bool integrate(double[][] tableau, double[] Y, int nErr, rateFunction f, double[] weight, double BI, bool useC2, Func<double[], double, double> calcC, Action<double[], double> onConc)
		{
			if (_MAXSTEP <= 0.0)
			{
				_INITSTEP = 1e-9; //default parameters
				_MAXSTEP = 0.04;
				_TOLERANCE = 1e-5;
			}

			int nStage = tableau.Length - 1;
			int nY = Y.Length;
			double[][] k = new double[nStage][];
			double[] yStage = new double[nY];
			double lastStep = _MAXSTEP;
			double curConc, oldConc, curConc2, oldConc2, concDiff;
			double fehler, fehlerAbs, scale, stepsize;
			double[] concChanges;
			double[] conc2Changes;
			int vecIx, s, j, l;
			double x, targetX, h0, tstep, sum;

			for (s = 0; s < nStage; ++s)
				k[s] = new double[nY];

			vecIx = 0;
			concChanges = _cValues;
			conc2Changes = useC2 ? _c2Values : new double[sz + 1];

			oldConc = concChanges[0];
			curConc = oldConc;
			oldConc2 = conc2Changes[0];
			curConc2 = oldConc2;
			// Leading zero-concentration points as in targetOOrk56.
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
			if (onConc != null)
				onConc(Y, curConc);

			x = _xValues[vecIx] - _MAXSTEP * 2.0; //start a little before the first data point
			fixed (double* pY = yStage)
			{
				do
				{
					targetX = _xValues[vecIx];
					concDiff = Math.Abs(oldConc - curConc) + Math.Abs(oldConc2 - curConc2);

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
						if (onConc != null && oldConc != curConc)
							onConc(Y, curConc);
					}

					if (x < targetX)
					{
						// curConc is still the previous point's concentration here.
						do
						{
							// Stage s evaluates the rates at Y plus the weighted earlier stages,
							// scaled by h0.
							for (s = 0; s < nStage; ++s)
							{
								for (j = 0; j < nY; ++j)
								{
									sum = Y[j];
									for (l = 0; l < s; ++l)
										sum += tableau[s - 1][l] * k[l][j];
									yStage[j] = sum;
								}
								fixed (double* pK = k[s])
									f(pY, pK, curConc, curConc2);
								for (j = 0; j < nY; ++j)
									k[s][j] *= h0;
							}

							fehlerAbs = 0.0;
							for (j = 0; j < nErr; ++j)
							{
								fehler = 0.0;
								for (l = 0; l < nStage; ++l)
									fehler += tableau[nStage][l] * k[l][j];
								fehlerAbs = Math.Max(fehlerAbs, Math.Abs(fehler / h0));
							}

							scale = Math.Pow(_TOLERANCE / (fehlerAbs + 1e-100), 0.2) * 0.87;

							if (fehlerAbs < _TOLERANCE)
							{
								for (j = 0; j < nY; ++j)
									for (l = 0; l < nStage; ++l)
										Y[j] += tableau[nStage - 1][l] * k[l][j];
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
									h0 = 1.0e-12;
								}
								lastStep = h0;
							}
						} while (x < targetX);
					}

					oldConc = curConc;
					curConc = _cValues[vecIx];
					oldConc2 = curConc2;
					curConc2 = conc2Changes[vecIx];
					// BI is added only to stored output at positive concentration.
					sum = 0.0;
					for (j = 0; j < nY; ++j)
						sum += weight[j] * Y[j];
					_calcyValues[vecIx] = curConc > 0.0 ? sum + BI : sum;
					_calcCValues[vecIx] = calcC != null ? calcC(Y, curConc) : curConc;
					++vecIx;
				} while (vecIx <= sz);
			}

			return true;
		}
		#endregion /*** - integrator ******/

		#region /*** - compute solutions ******/

		/***
		 * one-site binding with mass transport in quasi-steady state: the surface concentration
		 * Cs = (kt·c + kd·B)/(kt + ka·(Bmax − B)) gives dB/dt = kt·(c − Cs)
		 *
		 *  ka unit:	M-1*s-1;
		 *  kd unit:	s-1
		 *  kt unit:	#/(M*s)
		 */
		unsafe bool targetOODL(double[][] tableau, double ka, double kd, double kt, double Bmax, double BI)
		{
			return integrate(tableau, new double[1], 1,
				(Y, dY, c, c2) => dY[0] = kt * (ka * c * (Bmax - Y[0]) - kd * Y[0]) / (kt + ka * (Bmax - Y[0])),
				new double[] { 1.0 }, BI, false,
				(Y, c) => (kt * c + kd * Y[0]) / (kt + ka * (Bmax - Y[0])), null);
		}

		public bool targetOODLrk56(double ka, double kd, double kt, double Bmax, double BI)
		{
			return targetOODL(_rk56, ka, kd, kt, Bmax, BI);
		}

		public bool targetOODLrk45(double ka, double kd, double kt, double Bmax, double BI)
		{
			return targetOODL(_rkck45, ka, kd, kt, Bmax, BI);
		}

		/***
		 * one-site binding with depletion: Y[0] bound signal, Y[1] free ligand molecules in the
		 * volume vol, reset to c·6.023e23·vol whenever the concentration changes (new medium);
		 * only Y[0] enters the error
		 */
		public unsafe bool targetOODPrk56(double ka, double kd, double Bmax, double BI, double nB, double vol)
		{
			return integrate(_rk56, new double[2], 1,
				(Y, dY, c, c2) => fevalOneOneDP(0.0, Y, dY, ka, kd, nB, vol, Bmax),
				new double[] { 1.0, 0.0 }, BI, false,
				(Y, c) => Y[1] / (_AVOGADRO * vol), (Y, c) => Y[1] = c * _AVOGADRO * vol);
		}

		/***
		 * competition for one site: Y[0] ligand complex (concentration c), Y[1] competitor complex
		 * (concentration c2); the signal is s1·Y[0] + s2·Y[1]
		 */
		public unsafe bool targetOOCMPrk56(double ka1, double kd1, double ka2, double kd2, double s1, double s2, double Bmax, double BI)
		{
			return integrate(_rk56, new double[2], 2,
				(Y, dY, c, c2) => fevalOneOneCMP(0.0, Y, dY, ka1, kd1, ka2, kd2, c, c2, Bmax),
				new double[] { s1, s2 }, BI, true, null, null);
		}

		/***
		 * bivalent analyte: Y[0] free sites (starting at Bmax), Y[1] analyte bound once, Y[2] bound
		 * twice; the signal is the bound analyte Y[1] + Y[2]
		 */
		public unsafe bool targetBivalrk56(double ka1, double kd1, double ka2, double kd2, double Bmax, double BI)
		{
			return integrate(_rk56, new double[] { Bmax, 0.0, 0.0 }, 3,
				(Y, dY, c, c2) => fevalBivalent(0.0, Y, dY, c, ka1, kd1, ka2, kd2, Bmax),
				new double[] { 0.0, 1.0, 1.0 }, BI, false, null, null);
		}

		/***
		 * one-to-two: two independent sites, the signal is Y[0] + Y[1]
		 */
		public unsafe bool targetOTrk56(double ka1, double kd1, double ka2, double kd2, double Bmax1, double Bmax2, double BI)
		{
			return integrate(_rk56, new double[2], 2,
				(Y, dY, c, c2) => fevalOneTwo(0.0, Y, dY, c, ka1, kd1, ka2, kd2, Bmax1, Bmax2),
				new double[] { 1.0, 1.0 }, BI, false, null, null);
		}

		/***
		 * reverse one-to-two: the second site is given by the ratios ka1/ka2Q and
		 * Bmax1/Bmax1OverBmax2; the signal is Y[0] + Y[1]
		 */
		public unsafe bool targetOTfixQrk56(double ka1, double kd1, double ka2Q, double kd2, double Bmax1, double Bmax1OverBmax2, double BI)
		{
			return integrate(_rk56, new double[2], 2,
				(Y, dY, c, c2) => fevalOneTwoFixQ(0.0, Y, dY, c, ka1, kd1, ka2Q, kd2, Bmax1, Bmax1OverBmax2),
				new double[] { 1.0, 1.0 }, BI, false, null, null);
		}

		/***
		 * two-state binding: the complex Y[0] converts to Y[1] at ka2 and back at kd2 (both 1/s);
		 * the signal is Y[0] + Y[1]
		 */
		public unsafe bool targetOOMBrk56(double ka1, double kd1, double ka2, double kd2, double Bmax, double BI)
		{
			return integrate(_rk56, new double[2], 2,
				(Y, dY, c, c2) => fevalOneOneMB(0.0, Y, dY, c, ka1, kd1, ka2, kd2, Bmax),
				new double[] { 1.0, 1.0 }, BI, false, null, null);
		}
		#endregion /*** - compute solutions ******/

		#region /*** - integrator tests ******/
		/// <summary>
		/// Test curve of n points over 1500 s: baseline to 300 s, association at 1e-8 M (competitor
		/// 2e-8 M) up to 900 s, then dissociation.
		/// </summary>
		void makeTestCurve(int n)
		{
			double x, c;
			clearXCY();
			for (int i = 0; i < n; ++i)
			{
				x = 1500.0 * i / (n - 1);
				c = (x >= 300.0 && x < 900.0) ? 1e-8 : 0.0;
				addXCY(x, c, 2.0 * c, 0.0);
			}
		}

		/// <summary>
		/// Analytic one-to-one curve on the test curve (ka 1e5, kd 1e-3 and Bmax 100 unless given).
		/// </summary>
		double[] oneOneTest(double ka = 1e5, double kd = 1e-3, double Bmax = 100.0)
		{
			double[] y = new double[sz];
			targetOOanal(ka, kd, Bmax, 0.0);
			Array.Copy(_calcyValues, y, sz);
			return y;
		}

		/// <summary>
		/// Prints the computed curve at the end of association and at the end, and its largest
		/// distance from the reference.
		/// </summary>
		void reportTest(string name, double[] reference)
		{
			double maxDiff = 0.0;
			int iAssocEnd = 0;
			for (int i = 0; i < sz; ++i)
			{
				maxDiff = Math.Max(maxDiff, Math.Abs(_calcyValues[i] - reference[i]));
				if (_cValues[i] > 0.0)
					iAssocEnd = i + 1;
			}
			Console.WriteLine("{0}: {1} points, y({2}) = {3}, y({4}) = {5}, largest difference to the reference {6}",
				name, sz, _xValues[iAssocEnd], _calcyValues[iAssocEnd], _xValues[sz - 1], _calcyValues[sz - 1], maxDiff);
		}

		public void testIntegratorDL(int n)
		{
			makeTestCurve(n);
			double[] reference = oneOneTest();
			targetOODLrk45(1e5, 1e-3, 1e14, 100.0, 0.0);
			reportTest("DL rk45, kt 1e14 against one-to-one", reference);
			targetOODLrk56(1e5, 1e-3, 1e14, 100.0, 0.0);
			reportTest("DL rk56, kt 1e14 against one-to-one", reference);
		}

		public void testIntegratorDP(int n)
		{
			makeTestCurve(n);
			double[] reference = oneOneTest();
			targetOODPrk56(1e5, 1e-3, 100.0, 0.0, 1e9, 1.0);
			reportTest("DP, vol 1 l against one-to-one", reference);
		}

		public void testIntegratorOO(int n, bool useI)
		{
			makeTestCurve(n);
			double[] reference = oneOneTest();
			if (useI)
				targetOOrk56(1e5, 1e-3, 100.0, 0.0);
			reportTest(useI ? "OO rk56 against analytic" : "OO analytic", reference);
		}

		public void testIntegratorOOd(int n)
		{
			makeTestCurve(n);
			double[] reference = new double[sz];
			for (int i = 0; i < sz; ++i)
				reference[i] = 100.0 * Math.Exp(-1e-3 * (_xValues[i] - _xValues[0]));
			targetOODanal(1e-3, 100.0);
			reportTest("OOd against exponential decay", reference);
		}

		public void testIntegratorBV(int n)
		{
			makeTestCurve(n);
			double[] reference = oneOneTest();
			targetBivalrk56(1e5, 1e-3, 0.0, 1e-3, 100.0, 0.0);
			reportTest("BV, ka2 0 against one-to-one", reference);
		}

		public void testIntegratorCMP(int n)
		{
			makeTestCurve(n);
			double[] reference = oneOneTest();
			targetOOCMPrk56(1e5, 1e-3, 0.0, 1e-3, 1.0, 1.0, 100.0, 0.0);
			reportTest("CMP, ka2 0 against one-to-one", reference);
		}

		/// <summary>
		/// Reference for the one-to-two tests: sum of one-to-one curves with ka 1e5, kd 1e-3,
		/// Bmax 60 and ka 2e4, kd 1e-4, Bmax 40.
		/// </summary>
		double[] oneTwoTest()
		{
			double[] reference = oneOneTest(1e5, 1e-3, 60.0);
			double[] second = oneOneTest(2e4, 1e-4, 40.0);
			for (int i = 0; i < sz; ++i)
				reference[i] += second[i];
			return reference;
		}

		public void testIntegratorOT(int n)
		{
			makeTestCurve(n);
			double[] reference = oneTwoTest();
			targetOTrk56(1e5, 1e-3, 2e4, 1e-4, 60.0, 40.0, 0.0);
			reportTest("OT against two one-to-one curves", reference);
		}

		public void testIntegratorOOMB(int n)
		{
			makeTestCurve(n);
			double[] reference = oneOneTest();
			targetOOMBrk56(1e5, 1e-3, 0.0, 1e-3, 100.0, 0.0);
			reportTest("OOMB, ka2 0 against one-to-one", reference);
		}

		public void testIntegratorRevOT(int n)
		{
			makeTestCurve(n);
			double[] reference = oneTwoTest();
			targetOTfixQrk56(1e5, 1e-3, 5.0, 1e-4, 60.0, 1.5, 0.0);
			reportTest("RevOT against two one-to-one curves", reference);
		}
		#endregion /*** - integrator tests ******/

		#endregion /*** %%%%% METHODS %%%% ***/
	}
}
