/*
 * Round-trips assay data through Stor's binary file and reads settings back through gSet. The
 * first test fills a Stor with channels, samples and events. It saves the Stor and loads the file
 * into Stor.Instance. The next two tests write files with BinaryFormatter directly, one holding
 * the bare result of GetAssayAllData and one a foreign type, to drive Load's fallback and refusal
 * paths. The constructor points gSet at a fresh temporary file, so settings writes never reach a
 * shared file.
 */
using System.Diagnostics;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using AppSettings;
using Storage;
using Xunit;

public class StorageTests
{
	public StorageTests()
	{
		// xUnit builds a new instance for each test, so each test gets its own empty settings
		// file.
		gSet.FileName = Path.GetTempFileName();
	}

	[Fact]
	public void SdfFileLoadsBackWithChannelsValuesAndEvents()
	{
		Stor s = new Stor();
		s.Init(new[] { "Ch1", "Ch2" }, new[] { "Spr" }, new[] { "Hz" });
		// Each row is one channel, holding a leading value (0, 1, 2 over the three samples)
		// followed by that channel's reading.
		s.AddSample(new double[,] { { 0, 10 }, { 0, 20 } });
		// Events take the index of the latest sample as SampTime: 0 for this one, and 1 for the
		// injection after the second sample.
		s.AddInjectionStartCycle("cycle", new[] { 0 });
		s.AddSample(new double[,] { { 1, 12.5 }, { 1, 19 } });
		s.AddInjectionStartInject(new DeviceEvent.DevEvContentInjection { Reagent = "A", Volume = 50, VolumeUnit = "ul" }, new[] { 0, 1 });
		s.AddSample(new double[,] { { 2, 15 }, { 2, 18 } });
		s.AddAppMessage("done");
		string file = Path.GetTempFileName();
		Assert.True(s.SaveBinaryFile(file));

		Stor l = Stor.Instance;
		Assert.True(l.Load(file));
		Assert.Equal(2, l.ChanCount);
		Assert.Equal(new object[] { "Ch1", "Ch2" }, l.ChanNames.ToArray());
		Assert.Equal(1, l.getParamNr("Spr"));
		Assert.Equal(new[] { 10, 12.5, 15 }, l.getScaledValues(0, 1, true, false, false));
		// With the second flag set, channel 1 readings 20, 19, 18 come back relative to the first
		// one: 0, -1, -2.
		Assert.Equal(new[] { 0, -1.0, -2 }, l.getScaledValues(1, 1, false, true, false));
		Assert.Equal(3, l.DeviceEvents.Count);
		var start = (DeviceEvent.DevEvStruct)l.DeviceEvents[0];
		var inject = (DeviceEvent.DevEvStruct)l.DeviceEvents[1];
		var msg = (DeviceEvent.DevEvStruct)l.DeviceEvents[2];
		Assert.Equal(DeviceEvent.DevEvType.InjectionStartCycle, start.DevEvType);
		Assert.Equal(0, start.SampTime);
		Assert.Equal("A", ((DeviceEvent.DevEvContentInjection)inject.Content).Reagent);
		Assert.Equal(new[] { 0, 1 }, inject.ChanID);
		Assert.Equal(1, inject.SampTime);
		Assert.Equal("done", ((DeviceEvent.DevEvContentMessage)msg.Content).Message);
	}

	[Fact]
	public void SdfFileOfTheEarlierStructureLoadsAfterTheFirstTryFails()
	{
		Stor s = new Stor();
		s.Init(new[] { "Ch1" }, new[] { "Spr" }, new[] { "Hz" });
		s.AddSample(new double[,] { { 0, 10 } });
		string file = Path.GetTempFileName();
		// Writing the bare assay data, rather than what SaveBinaryFile writes, makes Load's first
		// read fail, so Load must take its second path.
		using (FileStream fs = File.Create(file)) new BinaryFormatter().Serialize(fs, s.GetAssayAllData());

		Stor l = new Stor();
		Assert.True(l.Load(file));
		Assert.Equal(new object[] { "Ch1" }, l.ChanNames.ToArray());
	}

	[Fact]
	public void FileHoldingATypeOutsideTheAssayDataIsRefusedByTheFormatter()
	{
		string file = Path.GetTempFileName();
		using (FileStream fs = File.Create(file)) new BinaryFormatter().Serialize(fs, new System.Version(1, 2));
		StringWriter log = new StringWriter();
		TextWriterTraceListener listener = new TextWriterTraceListener(log);
		Trace.Listeners.Add(listener);
		try
		{
			Assert.False(new Stor().Load(file));
		}
		finally
		{
			// Removed in finally so that later tests do not write into this listener's log.
			Trace.Listeners.Remove(listener);
		}
		listener.Flush();
		// Refused while reading, with the type named, not only when cast after it was made.
		Assert.Contains("System.Version, mscorlib", log.ToString());
		Assert.Contains("is not allowed in a data file", log.ToString());
	}

	[Fact]
	public void SettingIsReadBackFromTheFileAndMissingKeyGivesDefault()
	{
		gSet.WStr("application", "CSV-delimiter", ";");
		gSet.WColor("graph", "CursorColor", System.Drawing.Color.Red);
		Assert.Contains("CSV-delimiter=;", File.ReadAllLines(gSet.FileName));
		Assert.Equal(";", gSet.GStr("application", "CSV-delimiter", "\t"));
		Assert.Equal(System.Drawing.Color.Red, gSet.GColor("graph", "CursorColor", System.Drawing.Color.DarkGray));
		Assert.Equal(5, gSet.GInt("graph", "X-AutoScale interval", 5));
	}
}
