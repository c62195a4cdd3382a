// Stand-in for MailSender.MAPI, the hand-over of a message to the Windows mail client (MAPI) that
// KineticsTabPageForm.vb uses for the Interaction Map data e-mail. There is no mail client here: the
// message goes into an outbox folder, one folder per message holding message.txt (recipients,
// subject, body) and a copy of each attached file. The outbox is %TRACEDRAWER_OUTBOX%, or else
// TraceDrawer/Outbox under the user's local application data.
using System;
using System.Collections.Generic;
using System.IO;

namespace MailSender
{
	public class MAPI
	{
		readonly List<string> _attachments = new List<string>();
		readonly List<string> _recipients = new List<string>();

		public void AddAttachment(string file) { _attachments.Add(file); }

		public void AddRecipientTo(string address) { _recipients.Add(address); }

		// Writes the message and returns once it is in the outbox (the real call shows the client's
		// compose window).
		public void SendMailPopup(string subject, string body)
		{
			string outbox = Environment.GetEnvironmentVariable("TRACEDRAWER_OUTBOX");
			if (string.IsNullOrEmpty(outbox))
				outbox = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TraceDrawer", "Outbox");
			string folder = Path.Combine(outbox, DateTime.Now.ToString("yyyyMMdd-HHmmss-fff"));
			Directory.CreateDirectory(folder);
			var message = new List<string> { "To: " + string.Join("; ", _recipients), "Subject: " + subject };
			foreach (string file in _attachments)
			{
				File.Copy(file, Path.Combine(folder, Path.GetFileName(file)), true);
				message.Add("Attachment: " + Path.GetFileName(file));
			}
			message.Add("");
			message.Add(body);
			File.WriteAllLines(Path.Combine(folder, "message.txt"), message);
		}
	}
}
