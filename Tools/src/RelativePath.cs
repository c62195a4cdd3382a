/*
 * Builds a relative path from one backslash-separated path to another by comparing segments from
 * the start. Example: absolutePath C:\a\b\c and relativeTo C:\a\d\f.txt share C: and a, so one ..
 * is added for each of b and c, then d and f.txt follow, giving ..\..\d\f.txt.
 */
using System;

namespace Tools
{
	public class RelativePath
	{
		public static string Convert(string absolutePath, string relativeTo)
		{
			string[] absoluteDirectories = absolutePath.Split('\\');
			string[] relativeDirectories = relativeTo.Split('\\');

			//Get the shortest of the two paths
			int len = absoluteDirectories.Length < relativeDirectories.Length ? absoluteDirectories.Length : relativeDirectories.Length;

			//Use to determine where in the loop we exited
			int lastCommonRoot = -1;
			int index;

			//Find common root
			for (index = 0; index < len; index++)
			{
				// The comparison is exact and case-sensitive, so C: and c: count as different
				// segments.
				if (absoluteDirectories[index] == relativeDirectories[index])
				{
					lastCommonRoot = index;
				}
				else
				{
					break;
				}
			}

			//If we didn't find a common prefix then throw
			if (lastCommonRoot == -1)
			{
				// Thrown when even the first segments differ, for example two different drive
				// letters.
				throw new ArgumentException("Paths do not have a common base");
			}

			//Build up the relative path
			System.Text.StringBuilder relativePath = new System.Text.StringBuilder();

			//Add on the ..
			for (index = lastCommonRoot + 1; index < absoluteDirectories.Length; index++)
			{
				// Empty segments, such as one left by a trailing backslash, add no .. step.
				if( absoluteDirectories[index].Length > 0 )
				{
					relativePath.Append("..\\");
				}
			}

			//Add on the folders
			for (index = lastCommonRoot + 1; index < relativeDirectories.Length - 1; index++)
			{
				relativePath.Append(relativeDirectories[index] + "\\");
			}
			if (lastCommonRoot < relativeDirectories.Length - 1)
			{
				relativePath.Append(relativeDirectories[relativeDirectories.Length - 1]);
			}

			return relativePath.ToString();
		}
	}
}
