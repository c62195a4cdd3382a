/*
 * Carries assay events from any device to subscribers through one shared listener instance.
 * Devices call the static AddAssayEvent or AppendAssayEvent, which wrap channel, time, data and
 * description in an AssayEventMessageEventArgs and raise AssayEventEventHandler on that instance.
 * Subscribers attach to Instance, so every publisher and every listener share one invocation list.
 */
using System;

namespace Tools
{	
	/// <summary>
	/// This class lets any device add and, thus, emit an AssayEvent
	/// </summary>
	public class AssayEventListener
	{
		/// <summary>
		/// Created on the first read of Instance and then reused for the life of the process.
		/// </summary>
		private static AssayEventListener instance;

		public static AssayEventListener Instance
		{
			get
			{
				if (instance == null)
				{
					instance = new AssayEventListener(); 
				}
				return instance;
			}
		}

		// Define the event handlers.
		public event AssayEventMessageHandler AssayEventEventHandler;

		public static void AppendAssayEvent(int channel, string data, string description) 
		{
			// Sends -1 as the time, so handlers receive Time == -1 for events added this way.
			AddAssayEvent(channel, -1, data, description);
		}

		public static void AddAssayEvent(int channel, double time, string data, string description) 
		{
			AssayEventMessageEventArgs e = new AssayEventMessageEventArgs(channel, time, data, description); 
			// With no subscribers the event is dropped; otherwise every handler runs synchronously
			// on the caller's thread before this returns.
			if (Instance.AssayEventEventHandler != null) Instance.AssayEventEventHandler(Instance, e); //AssayEventMessage raises the event
		}
	}



	public class AssayEventMessageEventArgs : EventArgs
	{
		private int channel;
		private double time; 
		private string data;  //X,Y tube location, for example
		private string description;

		public AssayEventMessageEventArgs(int _channel, double _time, string _data, string _description)
		{
			channel = _channel;
			time = _time; 
			data = _data;
			description = _description; 
		}

		public int Channel
		{
			get { return channel; }
		}

		public double Time 
		{
			get { return time; }
		}

		public string Data
		{
			get { return data; }
		}

		public string Description
		{
			get { return description; }
		}
	}
}
