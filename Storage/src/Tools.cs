/*
 * Provides static helpers for file dialogs, export, numeric input checks, display colours, build
 * information and single-instance detection, plus a comparer that orders device events by their
 * offset from a channel baseline. The open and save dialogs remember the last folder under the
 * "Directories" section of AppSettings.gSet, keyed by the dialog caption. They return the chosen
 * filter pair, and SaveAssay uses that pair to pick the export routine on Stor. The colour helpers
 * share the static random generator and the colorCnt and dynamic fields.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Text;
using System.Diagnostics;
using Storage;

namespace Tools
{
	public static class Tools
	{
		/// <summary>
		/// Written by every clrRandom call, so the value seen here is whatever the last call
		/// produced.
		/// </summary>
		private static int colorCnt = 0;
		private static int dynamic = 0;
		/// <summary>
		/// Seeded from the current second, so two generators created within the same second produce
		/// the same sequence.
		/// </summary>
		private static Random random = new Random(DateTime.Now.Second);
		
		/// <summary>
		/// Each pattern is an extension without the "*." prefix, for example "sdf", and the search
		/// includes subfolders. Overlapping patterns can add the same file twice. On an error the
		/// files collected so far are still returned.
		/// </summary>
		public static ArrayList GetFiles(string DirName, string[] SearchPatterns)
		{
			Trace.TraceInformation("Reading directory...");
			ArrayList  dataInfos = new ArrayList();
			
			try
			{
				DirectoryInfo dir = new DirectoryInfo(DirName); 
				foreach(string pattern in SearchPatterns)
				{
					FileInfo[] file = dir.GetFiles("*." + pattern, SearchOption.AllDirectories );
					for(int i = 0; i < file.Length;i++)
					{
						dataInfos.Add(file[i]);
					}
				}
			}
			catch(Exception err)
			{
				Trace.TraceError("Error /dsfgggf/ {0}", err.Message);
			}
			
			return dataInfos;
		}
		
		/// <summary>
		/// Each fFilters entry is a full "Description|*.ext" pair, so joining them with "|" builds
		/// a valid Filter string. The returned fFormat is the whole pair the user picked.
		/// </summary>
		public static bool GetFileOpen(string DialogCaption, string DefaultFileName, string[] fFilters, out string fName, out string fFormat)
		{
			OpenFileDialog openFileDialog1 = new OpenFileDialog();
			fName = null;
			fFormat = null;
			string filters = fFilters[0];
			for(int i = 1; i < fFilters.Length; i++)
				filters += "|" + fFilters[i];
			// The remembered folder is keyed by the caption, so dialogs with different captions
			// keep separate folders. A folder that no longer exists falls back to the working
			// directory.
			openFileDialog1.InitialDirectory = AppSettings.gSet.GStr("Directories", DialogCaption, Directory.GetCurrentDirectory());
			if(!Directory.Exists(openFileDialog1.InitialDirectory))
				openFileDialog1.InitialDirectory = Directory.GetCurrentDirectory();
			openFileDialog1.FileName = DefaultFileName;
			openFileDialog1.RestoreDirectory = true;
			openFileDialog1.AddExtension = true;
			openFileDialog1.CheckPathExists = true;
			openFileDialog1.CheckFileExists = true;
			openFileDialog1.SupportMultiDottedExtensions = false;
			openFileDialog1.ValidateNames = true;
			openFileDialog1.Filter = filters;
			openFileDialog1.Title = DialogCaption;
			DialogResult res; 
			if((res =  openFileDialog1.ShowDialog()) == DialogResult.OK) 
			{
				fName = openFileDialog1.FileName;
				FileInfo fInfo = new FileInfo(fName);
				AppSettings.gSet.WStr("Directories", DialogCaption, fInfo.DirectoryName);
				// FilterIndex is 1-based; index 2 selects fFilters[1].
				fFormat = fFilters[openFileDialog1.FilterIndex - 1];
				return true;
			}
			return false;		
		}

		/// <summary>
		/// Works like GetFileOpen, but it does not check that the remembered folder still exists,
		/// and it asks before overwriting a file.
		/// </summary>
		public static bool GetFileSave(string DialogCaption, string DefaultFileName, string[] fFilters, out string fName, out string fFormat)
		{
			SaveFileDialog saveFileDialog1 = new SaveFileDialog();
			fName = null;
			fFormat = null;
			string filters = fFilters[0];
			for(int i = 1; i < fFilters.Length; i++)
				filters += "|" + fFilters[i];
			saveFileDialog1.InitialDirectory = AppSettings.gSet.GStr("Directories", DialogCaption, Directory.GetCurrentDirectory());
			saveFileDialog1.FileName = DefaultFileName;
			saveFileDialog1.RestoreDirectory = true;
			saveFileDialog1.AddExtension = true;
			saveFileDialog1.CheckPathExists = true;
			saveFileDialog1.OverwritePrompt = true;
			saveFileDialog1.SupportMultiDottedExtensions = false;
			saveFileDialog1.ValidateNames = true;
			saveFileDialog1.Filter = filters;
			saveFileDialog1.Title = DialogCaption;
			DialogResult res; 
			if((res =  saveFileDialog1.ShowDialog()) == DialogResult.OK) 
			{
				fName = saveFileDialog1.FileName;
				FileInfo fInfo = new FileInfo(fName);
				AppSettings.gSet.WStr("Directories", DialogCaption, fInfo.DirectoryName);
				fFormat = fFilters[saveFileDialog1.FilterIndex - 1];
				return true;
			}
			return false;		
		}

		/// <summary>
		/// Returns the saved file name without its extension. It returns an empty string when the
		/// store has no samples, the dialog is cancelled or the file is not found afterwards.
		/// </summary>
		public static string SaveAssay(Stor assay, string DialogCaption, string[] fFilters)
		{
			if(assay.getSampCount(0) == 0)
			{
				Trace.TraceError("There is no data to save in the storage.");
				return string.Empty;
			}
			
			string fName, fFormat;
			bool resSave = false;
			if(resSave = Tools.GetFileSave(DialogCaption, assay.Experiment, fFilters, out fName, out fFormat))
			{
				// The experiment name is taken from the chosen file name before export, so the
				// written file carries the new name.
				assay.Experiment = Path.GetFileNameWithoutExtension(fName);
				// Matches the exact filter text the user chose, so these case labels must stay
				// identical to the strings the caller passes in fFilters.
				switch(fFormat)
				{
					case "IxsaNia data file (*.sdf)|*.sdf":
						assay.SaveBinaryFile(fName);
						break;
					case "CSV-datafile (*.csv)|*.csv":
						assay.SaveTextFile(fName, ";", assay.DataSettingCriteria);
						break;
					case "Textfile (*.txt)|*.txt":
						assay.SaveTextFile(fName, "\t", assay.DataSettingCriteria);
						break;
					case "Biacore format, continiuous data (*.txt)|*.txt":
					case "Biacore format, individual injections (*.txt)|*.txt":
					case "Extended txt format (*.txt)|*.txt":
						assay.SaveBiacoreFile(fName, "\t", assay.DataSettingCriteria, fFormat);
						break;
					default:
						Trace.TraceError("Error /wer34yg/ - unknown format for saving : {0}", fFormat);
						break;
				}
			}
			string pureFName = String.Empty;
			
			if(resSave)
			{
				try
				{
					FileInfo finfo = new FileInfo(fName);
					if(finfo.Exists)
					{
						pureFName = finfo.Name;
						string ext = finfo.Extension;
						// Cuts the extension off the end of the name. "run.sdf"
						// with ".sdf" gives "run".
						if(ext.Length > 0 && pureFName.Length > ext.Length)
						{
							pureFName = pureFName.Substring(0, pureFName.Length - ext.Length);
						}
					}
				}
				catch
				{
					
				}
			}
			
			return pureFName;
		}
		
		/// <summary>
		/// Copies inArr[inStartIndex..inEndIndex] inclusive with no offset.
		/// </summary>
		public static void GetPartArray(double[] inArr, int inStartIndex, int inEndIndex, out double[] outArray)
		{
			GetPartArray(inArr, inStartIndex, inEndIndex, out outArray, 0);
		}
		
		public static void GetPartArrayList(double[] inArr, int inStartIndex, int inEndIndex, out ArrayList outArrList, double Offset)
		{
			outArrList = new ArrayList();
			// Only the end index is clamped to the last element; the start index is used as given.
			if(inEndIndex >= inArr.Length)
				inEndIndex = inArr.Length - 1;
			for(int i = inStartIndex; i <= inEndIndex; i++)
				outArrList.Add(inArr[i] - Offset);
		}
		
		public static void GetPartArray(double[] inArr, int inStartIndex, int inEndIndex, out double[] outArray, double Offset)
		{
			// Example: for a length-5 array with start 2 and end 10, end becomes 4 and the result
			// holds 3 values, each minus Offset.
			if(inEndIndex >= inArr.Length)
				inEndIndex = inArr.Length - 1;
			outArray = new double[inEndIndex - inStartIndex + 1];
			for(int i = inStartIndex; i <= inEndIndex; i++)
				outArray[i - inStartIndex] = inArr[i] - Offset;
		}

		public static string ModuleInfo(string mName, Assembly Ass)
		{
			Version ver = Ass.GetName().Version;
			// Decodes the build date from the version, where Build counts days since 1 Jan 2000
			// and Revision counts two-second steps since midnight.
			DateTime build = new DateTime(2000, 1, 1, 0, 0, 0);
			build = build.AddDays(ver.Build);
			DateTime dt = build.AddSeconds(ver.Revision * 2);
			// Moves the time forward one hour when the decoded moment falls in daylight saving
			// time for the current zone.
			if( System.TimeZone.IsDaylightSavingTime(dt, System.TimeZone.CurrentTimeZone.GetDaylightChanges(dt.Year)) )
				dt = dt.AddHours(1.0);				
			string mInfo = String.Format("{0} {1}  Build date:{2}", mName, ver.ToString(), dt.ToString("dd/MM/yy, HH:mm"));
			Trace.WriteLine(mInfo);
			return mInfo;
		}

		public static bool IsNumber(object sender, ref CancelEventArgs e)
		{
			return IsNumber(sender, ref e, 0, 0, false);
		}
		
		public static bool IsNumber(object sender, ref CancelEventArgs e, int MinVal, int MaxVal)
		{
			return IsNumber(sender, ref e, MinVal, MaxVal, false);
		}
			
		/// <summary>
		/// Meant for a TextBox Validating handler: on invalid text it selects the text and cancels
		/// the event, so focus stays in the box.
		/// </summary>
		public static bool IsNumber(object sender, ref CancelEventArgs e, int MinVal, int MaxVal, bool OnlyInteger)
		{
			if(!IsNumber(((TextBox)sender).Text, MinVal, MaxVal, OnlyInteger))
			{
				((TextBox)sender).SelectAll();
				e.Cancel = true;
				return false;
			}
			return true;
		}
		
		public static bool IsNumber(string Val)
		{
			return IsNumber(Val, 0, 0, false);
		}

    	/// <summary>
    	/// Tries int first. If that fails and decimals are allowed, it tries double and then float,
    	/// both with the CULTURE_Inf format. With OnlyInteger set, "3.5" is rejected at once.
    	/// </summary>
    	public static bool IsNumber(string Val, int MinVal, int MaxVal, bool OnlyInteger)
    	{
			bool res = false;
			double pVal = 0.0;
			try
			{
				int tv = 0;
				tv = int.Parse(Val);
				res = true;
				pVal = tv;
			}
			catch
			{
				if(!OnlyInteger)
				{
					try
					{
						double pv = 0.0;
						pv = double.Parse(Val, AppSettings.gSet.CULTURE_Inf);
						res = true;
						pVal = pv;
					}
					catch
					{
						try
						{
							float fv = 0.0f;
							fv = float.Parse(Val, AppSettings.gSet.CULTURE_Inf);
							res = true;
							pVal = fv;
						}
						catch
						{
							res = false;
						}
					}
				}
			}
			if(res)
				if(MinVal != 0 || MaxVal !=0)
					if(pVal > MaxVal || pVal < MinVal)
						res = false;
			return res;
		}
    	
		public static Color clrRandom()
		{
			Color clr = Color.Red;
			
			int primal = 33;
			int step =   77;
			// Gives colorCnt in 0..850, since 65535 / 77 is 851 and the upper bound is exclusive.
			colorCnt = random.Next(0, (65535 / step));
			// Example: colorCnt 5 gives (33 + 385) % 256 = 162, and 5 % 3 = 2 selects blue, giving
			// (33, 33, 162).
			dynamic = (primal + colorCnt * step) % 256;
			
			switch(colorCnt%3)
			{
				case 0:
					clr = Color.FromArgb(dynamic, primal, primal);
					break;
				case 1:
					clr = Color.FromArgb(primal, dynamic, primal);
					break;
				case 2:
					clr = Color.FromArgb(primal, primal, dynamic);
					break;
			}
			return clr;
		}

		public static Color MixColor(Color LightColor, Color IntenseColor)
		{
			// Weights the intense colour twice: red 255 and 0 give 85. Alpha is not carried over,
			// so the result is opaque.
			int r = (LightColor.R + 2 * IntenseColor.R) / 3;
			int g = (LightColor.G + 2 * IntenseColor.G) / 3;
			int b = (LightColor.B + 2 * IntenseColor.B) / 3;			
			return Color.FromArgb(r, g, b);
		}
		
		public static Color BlackOrWhite(Color color)
		{
			int channelSum = color.R + color.G + color.B;
			// A channel sum above 384 (roughly half of 765) counts as light and gets black text.
			// For example, (200, 200, 0) sums to 400 and gives black.
			if(channelSum > 384)
				return Color.Black;
			else
				return Color.White;
		}
		
		public static void WriteTextLine(FileStream fStream, string value)
		{
			// GetBytes emits no byte-order mark and nothing is appended, so the caller must
			// include any line terminator.
			byte[] title = new UTF8Encoding(true).GetBytes(value);
			fStream.Write(title, 0, title.Length);
		}
		
		/// <summary>
		/// Запущен ли уже другой экземпляр приложения
		/// </summary>
		public static bool IsRunning()
		{
			return IsRunning(false);
		}
		/// <summary>
		/// Запущен ли уже другой экземпляр приложения
		/// </summary>
		public static bool IsRunning(bool showWarning)
		{
			bool res = false;
			Process[] PrList = Process.GetProcesses();
			int cnt = 0;
			foreach(Process pr in PrList)
			{
				if(pr.ProcessName == Application.ProductName)
					cnt++;
			}
			// The count includes the current process, so only more than one match means another
			// copy is running.
			res = cnt > 1;
			if(res && showWarning)
				MessageBox.Show("Application " + Application.ProductName + " is allready running.", "Running application", MessageBoxButtons.OK, MessageBoxIcon.Error);
			return res;
		}
	}
	
	/// <summary>
	/// Orders device events by sample time relative to the baseline of their first channel, so
	/// events on channels with different baselines sort on a common scale.
	/// </summary>
	public class SampTimeComparer : IComparer
	{
		private Stor assay;
	    int IComparer.Compare(Object x, Object y)
	    {
			// Only the sign of the difference is used, so differences below one unit still order
			// correctly.
			double difference = possition((DeviceEvent.DevEvStruct)x) - possition((DeviceEvent.DevEvStruct)y);
			int r = 0;
			if(difference > 0.0)
				r = 1;
			else if(difference < 0.0)
				r = -1;
			return r;
	    }
	    
		public SampTimeComparer(Stor pAssay)
		{
			assay = pAssay;
		}
		private double possition(DeviceEvent.DevEvStruct dev)
		{
			if(dev.ChanID != null)
				if(dev.ChanID.Length == 0)
					dev.ChanID = null;
				
			// Events with no channel, or an empty channel list, are measured against the baseline
			// of channel 0.
			int cID = dev.ChanID == null ? 0 : dev.ChanID[0];
			return dev.SampTime - assay.getBaseLine(cID, 0);
		}
	}
}
