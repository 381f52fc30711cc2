using System;
using System.Threading;

namespace lanviLor
{
	/// <summary>
	/// GenericWaitHandle class. Provides an instantiable concrete version of the the
	/// WaitHandle class.
	/// 
	/// WaitHandle is an abstract class and must be inherited to be used. This class
	/// provides a solution that wraps an existing OS handle.
	/// 
	/// </summary>
	/// 
	class GenericWaitHandle : WaitHandle
	{
		/// <summary>
		/// Constructor that accepts an OS Handle
		/// </summary>
		/// <param name="handle">A previously created handle</param>
		public GenericWaitHandle(IntPtr handle)
		{
			//Set the handle within the WaitHandle class
			Handle=handle;
		}

		/// <summary>
		/// Clearing Handle before base disposal keeps the wrapper from closing the process handle,
		/// which stays owned by the Process object that handed it out.
		/// </summary>
		protected override void Dispose(bool explicitDisposing)
		{
			Handle=IntPtr.Zero;
			base.Dispose(explicitDisposing);
		}

	}
}
