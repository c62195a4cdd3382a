// Stand-in for the Interaction Map 3D viewer that ImapToolForm.vb starts (the im3DViewer setting)
// with "<IMAP.imp path>" <colorScale>. It reads the .imp file (interactionMapData: ka and kd axis
// values and the map, ';'-separated) and prints what it holds instead of drawing it in 3D.
using System;
using System.Globalization;
using System.Linq;
using System.Xml;

namespace ImapViewer
{
	static class Program
	{
		static int Main(string[] args)
		{
			if (args.Length == 0)
			{
				Console.Error.WriteLine("usage: ImapViewer <file.imp> [colorScale]");
				return 1;
			}
			var doc = new XmlDocument();
			doc.Load(args[0]);
			XmlNode root = doc.SelectSingleNode("interactionMapData");
			double[] ka = Values(root.SelectSingleNode("ka").InnerText);
			double[] kd = Values(root.SelectSingleNode("kd").InnerText);
			double[] map = Values(root.SelectSingleNode("imap").InnerText);
			Console.WriteLine("Interaction map: " + args[0]);
			Console.WriteLine("Color scale: " + (args.Length > 1 ? args[1] : ""));
			Console.WriteLine("Map size: {0} ka x {1} kd ({2} values)", ka.Length, kd.Length, map.Length);
			if (ka.Length > 0 && kd.Length > 0)
				Console.WriteLine("ka {0:G4} .. {1:G4}, kd {2:G4} .. {3:G4}", ka.Min(), ka.Max(), kd.Min(), kd.Max());
			if (map.Length > 0)
				Console.WriteLine("Value range: {0:G6} .. {1:G6}", map.Min(), map.Max());
			return 0;
		}

		static double[] Values(string text)
		{
			return text.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)
				.Select(v => double.Parse(v.Trim(), NumberStyles.Any, CultureInfo.InvariantCulture)).ToArray();
		}
	}
}
