/*
 * The program's settings store: an ini-style text file of "[section]" headers followed by
 * "key=value" lines. A section may instead hold plain lines (lists such as "colour palette"),
 * which GSectionnLines returns. Every call reads or rewrites the file, so nothing is cached. The
 * file is Storage.ini in the TraceDrawer folder of the user's application-data folder; FileName
 * may point elsewhere. Numbers are stored in the invariant culture, colours as HTML names.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using NationalInstruments.UI;

namespace AppSettings
{
	public static class gSet
	{
		public static CultureInfo CULTURE_Inf = CultureInfo.InvariantCulture;
		public static string FileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TraceDrawer", "Storage.ini");

		private static List<string> readLines()
		{
			return File.Exists(FileName) ? File.ReadAllLines(FileName).ToList() : new List<string>();
		}
		/// <summary>
		/// Index of the section header, or -1; the section runs up to the next "[" line.
		/// </summary>
		private static int findSection(List<string> lines, string section)
		{
			return lines.FindIndex(l => l.Trim() == "[" + section + "]");
		}
		private static int findKey(List<string> lines, string section, string key)
		{
			int i = findSection(lines, section);
			if (i < 0) return -1;
			for (i++; i < lines.Count && !lines[i].TrimStart().StartsWith("["); i++)
				if (lines[i].Contains("=") && lines[i].Substring(0, lines[i].IndexOf('=')).Trim() == key) return i;
			return -1;
		}
		public static string GStr(string section, string key, string dflt)
		{
			return GStr(section, key, dflt, true);
		}
		/// <summary>
		/// A missing key gives dflt, which is written into the file when WriteDefault is true.
		/// </summary>
		public static string GStr(string section, string key, string dflt, bool WriteDefault)
		{
			List<string> lines = readLines();
			int i = findKey(lines, section, key);
			if (i >= 0) return lines[i].Substring(lines[i].IndexOf('=') + 1).Trim(' ');
			if (WriteDefault) WStr(section, key, dflt);
			return dflt;
		}
		public static void WStr(string section, string key, string value)
		{
			List<string> lines = readLines();
			int i = findKey(lines, section, key);
			if (i >= 0) lines[i] = key + "=" + value;
			else
			{
				i = findSection(lines, section);
				if (i < 0) { lines.Add("[" + section + "]"); i = lines.Count - 1; }
				lines.Insert(i + 1, key + "=" + value);
			}
			Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(FileName)));
			File.WriteAllLines(FileName, lines);
		}
		public static bool GBol(string section, string key, bool dflt)
		{
			bool v;
			return bool.TryParse(GStr(section, key, dflt.ToString()), out v) ? v : dflt;
		}
		public static int GInt(string section, string key, int dflt)
		{
			int v;
			return int.TryParse(GStr(section, key, dflt.ToString(CULTURE_Inf)), NumberStyles.Integer, CULTURE_Inf, out v) ? v : dflt;
		}
		public static double GDouble(string section, string key, double dflt)
		{
			double v;
			return double.TryParse(GStr(section, key, dflt.ToString(CULTURE_Inf)), NumberStyles.Float, CULTURE_Inf, out v) ? v : dflt;
		}
		public static Color GColor(string section, string key, Color dflt)
		{
			return ColorParse(GStr(section, key, ColorTranslator.ToHtml(dflt)), dflt);
		}
		public static void WColor(string section, string key, Color value)
		{
			WStr(section, key, ColorTranslator.ToHtml(value));
		}
		/// <summary>
		/// A colour name or "#RRGGBB"; anything else gives dflt.
		/// </summary>
		public static Color ColorParse(string text, Color dflt)
		{
			try { return ColorTranslator.FromHtml(text); }
			catch (Exception) { return dflt; }
		}
		/// <summary>
		/// The value names one of LineStyle's static styles, such as "Solid".
		/// </summary>
		public static LineStyle GLineStyle(string section, string key, LineStyle dflt)
		{
			PropertyInfo p = typeof(LineStyle).GetProperty(GStr(section, key, "", false), BindingFlags.Public | BindingFlags.Static);
			return p == null ? dflt : (LineStyle)p.GetValue(null, null);
		}
		/// <summary>
		/// The composite format, such as "{0:0.000}", that values of the unit are shown with.
		/// </summary>
		public static string GFormat(string unit)
		{
			return GStr("value format", unit, "{0}");
		}
		public static bool IsSection(string section)
		{
			return findSection(readLines(), section) >= 0;
		}
		/// <summary>
		/// The non-blank lines of the section; empty when the section is missing.
		/// </summary>
		public static string[] GSectionnLines(string section)
		{
			List<string> lines = readLines();
			int i = findSection(lines, section);
			if (i < 0) return new string[0];
			return lines.Skip(i + 1).TakeWhile(l => !l.TrimStart().StartsWith("[")).Select(l => l.Trim()).Where(l => l.Length > 0).ToArray();
		}
	}
}
