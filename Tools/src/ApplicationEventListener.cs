/*
 * Provides one shared publish point for string command messages across the application. Instance
 * creates the single listener on first use. Subscribers attach to ApplicationEventEventHandler,
 * whose add and remove run synchronized on that instance. SendEvent wraps the command and args in
 * event args and calls every subscriber in turn, on the caller's thread, with the listener as
 * sender.
 */
using System.Runtime.CompilerServices;

namespace Tools
{
    /// <summary>
    ///   ApplicationEventListener class singleton implementation handling Event Listener such as MessageBus subscribers.
    ///   <para>
    ///     Implemented as instance to support further development of interprocess communication capability.
    ///   </para>
    /// </summary>
	public class ApplicationEventListener
	{
		private static ApplicationEventListener instance;

		public static ApplicationEventListener Instance
		{
			get 
			{
				if (instance == null)
				{
					instance = new ApplicationEventListener();
				}
				return instance;
			}
		}

		private ApplicationEventMessageHandler applicationEventHandler;
		public event ApplicationEventMessageHandler ApplicationEventEventHandler
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { applicationEventHandler += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { applicationEventHandler -= value; }
		}

		public static void SendEvent(string command, string args)
		{
			ApplicationEventMessageEventArgs e = new ApplicationEventMessageEventArgs(command, args);

			// With no subscribers attached, the message is simply dropped.
			if (Instance.applicationEventHandler != null)
				Instance.applicationEventHandler(Instance, e);
		}
	}
}
