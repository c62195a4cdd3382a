/*
 * Carries one message of the application event bus: a command string naming the action and an args
 * string with its parameters. Both are set once in the constructor and exposed only through
 * getters, so handlers that receive the same instance cannot change what later handlers see.
 */
using System;

namespace Tools
{
    /// <summary>
    /// An <see cref="System.EventArgs">EventArgs</see> class that contains
    /// information about the <b>command</b> and <b>args</b> property associated
    /// with a publish event designed to be managed across the context of a Windows.Application.
    /// </summary>
	public class ApplicationEventMessageEventArgs : EventArgs
	{
		/// <summary>
		/// The command property that is used to indentify action to be executed.
		/// </summary>
		private string command;
		
		/// <summary>
		/// The args property is used to supply any parameters to encapsulate 
		/// additional information relevant to the action associated with the
		/// event.
		/// </summary>
		private string args;

		/// <summary>
		/// ApplicationEventMessageEventArgs class Constructor.<br>
		/// Initializes a new instance of the ApplicationEventMessageEventArgs class.<br>
		/// command and args, represent string information passed between 
		/// listeners and publishers.
		/// </summary>
		/// <param name="_command">A string representation of the Action key.</param>
		/// <param name="_args">A string reperesentation of XML.</param>
		public ApplicationEventMessageEventArgs(string _command, string _args)
		{
			// Values are stored as given; null is neither checked nor replaced.
			command = _command;
			args = _args;
		}

		/// <summary>
		/// The command property that is used to indentify action to be executed.
		/// </summary>
		public string Command
		{
			get{ return command; }
		}

		/// <summary>
		/// The args property is used to supply any parameters to encapsulate 
		/// additional information relevant to the action associated with the
		/// event.
		/// </summary>
		public string Args
		{
			get{ return args; }
		}
	}
}
