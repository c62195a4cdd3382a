/*
 * Exposes Windows timing calls: elapsed seconds are the counter difference divided by the
 * frequency, so 3,000,000 ticks at 10,000,000 per second gives 0.3 s.
 */
using System.Runtime.InteropServices;

namespace Tools
{
	public class SystemOSWrapper
	{
		[DllImport("kernel32.dll",EntryPoint = "QueryPerformanceCounter")]
		public static extern int QueryPerformanceCounter(ref long Counter);

		[DllImport("kernel32.dll",EntryPoint = "QueryPerformanceFrequency")]
		public static extern int QueryPerformanceFrequency(ref long Frequency);

		[DllImport("winmm.dll",EntryPoint = "timeBeginPeriod")]
		public static extern uint timeBeginPeriod(uint period); //minimum is 1 ms
	}
}
