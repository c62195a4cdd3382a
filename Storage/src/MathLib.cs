/*
 * Statistics over a series of samples, used by Stor's getMean and getStdDev.
 */
using System;
using System.Linq;

namespace Tools
{
	public static class MathLib
	{
		public static double Mean(double[] values)
		{
			return values.Average();
		}
		/// <summary>
		/// The sample standard deviation (divided by n - 1).
		/// </summary>
		public static double StandardDeviation(double[] values)
		{
			double mean = Mean(values);
			return Math.Sqrt(values.Sum(v => (v - mean) * (v - mean)) / (values.Length - 1));
		}
	}
}
