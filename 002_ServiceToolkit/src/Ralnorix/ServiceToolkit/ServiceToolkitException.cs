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

		// The toolkit's own numbers read their text from the string table shipped with the host;
		// any other number is an HRESULT and takes the system's message for it.
		private static System.Resources.ResourceManager m_Strings = new System.Resources.ResourceManager("Ralnorix.ServiceToolkit.Strings", typeof(ServiceToolkitException).Assembly);

		public ServiceToolkitException(int number)
		{
			m_Number = number;
			m_Message = m_Strings.GetString(number.ToString());
			if (m_Message == null)
			{
				m_Message = ((System.Exception) System.Runtime.InteropServices.Marshal.GetExceptionForHR(number) ?? new System.ComponentModel.Win32Exception(number)).Message;
			}
		}
	}
}
