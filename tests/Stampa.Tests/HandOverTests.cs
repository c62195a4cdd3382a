/*
 * Hands a mail with one attachment to MailSender.MAPI and checks the folder named by
 * TRACEDRAWER_OUTBOX for a message file and a copy of the attachment. It then saves a three-by-two
 * interaction map and checks the summary that ImapViewer.exe prints for it.
 */
using System;
using System.Diagnostics;
using System.IO;
using InteractionMapExport;
using Xunit;

// Mono's test host crashed now and then (in the runtime, under xunit's method invoke) while the report
// test drew beside these: one class at a time, as in Tools.Tests.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Stampa.Tests
{
	public class HandOverTests
	{
		[Fact]
		public void MailGoesToTheOutboxWithACopyOfTheAttachment()
		{
			string outbox = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
			// A fresh random outbox means the first subfolder found later can only belong to this
			// mail.
			Environment.SetEnvironmentVariable("TRACEDRAWER_OUTBOX", outbox);
			string file = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".txt");
			File.WriteAllText(file, "<interactionMapData />");

			var mail = new MailSender.MAPI();
			mail.AddAttachment(file);
			mail.AddRecipientTo("imap@example.com");
			mail.SendMailPopup("Interaction map data", "This message is generated automatically");
			// The original is deleted before the checks, so the last assertion can pass only on
			// the copy kept in the outbox.
			File.Delete(file);

			string folder = Directory.GetDirectories(outbox)[0];
			string message = File.ReadAllText(Path.Combine(folder, "message.txt"));
			Assert.Contains("To: imap@example.com", message);
			Assert.Contains("Subject: Interaction map data", message);
			Assert.Equal("<interactionMapData />", File.ReadAllText(Path.Combine(folder, Path.GetFileName(file))));
		}

		[Fact]
		public void ViewerReportsTheMapItIsGiven()
		{
			var data = new InteractionMapExportData(17732521);
			data.ka = new[] { 1e3, 1e4, 1e5 };
			data.kd = new[] { 1e-3, 1e-2 };
			// Three rows by two columns match the three ka and two kd values, and the smallest
			// value 0 and largest 3 give the expected range line.
			data.ImapData = new double[,] { { 0, 0.5 }, { 1.5, 2 }, { 0.25, 3 } };
			string path = Path.Combine(Path.GetTempPath(), "IMAP.imp");
			data.GetXML().Save(path);

			var start = new ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ImapViewer.exe"), "\"" + path + "\" 2")
			{
				UseShellExecute = false,
				RedirectStandardOutput = true
			};
			using (Process viewer = Process.Start(start))
			{
				// Reading all output before WaitForExit keeps the viewer from blocking on a full
				// output pipe.
				string output = viewer.StandardOutput.ReadToEnd();
				viewer.WaitForExit();
				Assert.Contains(path, output);
				Assert.Contains("Map size: 3 ka x 2 kd", output);
				Assert.Contains("Value range: 0 .. 3", output);
			}
		}
	}
}
