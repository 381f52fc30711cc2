using System;

using Ralnorix.StateCoder;

namespace Ralnorix.ServiceToolkit
{
	/// <summary>
	/// Exception type thrown by the toolkit; it carries a numeric error code next to the message
	/// text.
	/// </summary>
	public class ServiceToolkitException : System.ApplicationException
	{
		private string m_Message;
		private int m_Number;

		public override string Message { get{ return m_Message; } }
		public int ErrorNumber { get { return m_Number; } }
	}
}
