/*
 * Removes every whitespace character, including tabs and line breaks, not only spaces.
 */
using System;
using System.Text.RegularExpressions;

namespace Tools
{
	public class StringManipulation
	{
		public static string RemoveEmbeddedSpaces(string str)
		{
			Regex rex = new Regex(@"\s");
			return rex.Replace(str, "");
		}
	}
}
