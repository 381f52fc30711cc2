using System;
using System.Threading;
using System.Runtime.CompilerServices;
using System.Diagnostics;
using Ralnorix.NtServiceToolkit20;

namespace lanviLor {
	public class Application : MarshalByRefObject
	{ 
		private string exeName;  //Stores "active" EXE name, so Resume can be used
		internal WaitHandle exeProcessHandle; //Handle of the started process
		internal Process exeProcess; //The child process
		int iWaitThread; //Wait index of wait operation
		private Service myServiceObject;
		internal Service ServiceObject
		{
			set{myServiceObject=value;}
		}
        internal Application()
		{
		}

		/* 
		
		[ Monitor specific: Start ]

		ResumeEXE and SetEXE are used to monitor an external process.
		ResumeEXE restarts monitoring of the current EXE; SetEXE must have been
		called before ResumeEXE so that an EXE name is known.

		*/

		//Resumes monitoring of the "existing" EXE

		internal int ResumeEXE()
		{
			// Passing null keeps the stored exeName, so this only restarts a program SetEXE named
			// earlier.
			SetEXE(null);
			return 0;
		}


		//SetEXE Sets up monitoring for a new EXE, starts it, or resumes monitoring the current EXE 
		public int SetEXE(string NewExeName)
		{
			ProcessStartInfo psi = new ProcessStartInfo();
			WaitHandle[] waitHandle=new WaitHandle[1];
	
			/* 
			
			[Monitor specific: Start]

			Set up the external process monitoring through the SetWaitOperation call.
			
			*/
			if (NewExeName!=null) {
				exeName=NewExeName;
			}
			//Close out the old process
			if (exeProcessHandle != null)
			{
				exeProcess.Close();
			}
			
			//Close out the old wait operation
			if (iWaitThread!=0){
				// The previous wait is cleared before a new one is registered, so only one wait
				// index is held at a time; zero means none was set yet.
				myServiceObject.Ctl.ClearWaitOperation(iWaitThread);
			}

			//Now start the new process
			psi.WindowStyle=ProcessWindowStyle.Normal;
			psi.FileName=exeName;

			exeProcess=Process.Start(psi);

			try
			{
				// If reading the handle throws, the trace is the only record; exeProcessHandle
				// keeps its previous value and that is what gets registered below.
				exeProcessHandle=new GenericWaitHandle(exeProcess.Handle);
			}
			catch (Exception e)
			{
				myServiceObject.Ctl.Trace("Error occurred during call to GenericWaitHandle: "+e.ToString(),4);
			}
			waitHandle[0]=exeProcessHandle;
			
			// The -1 timeout waits without limit; the returned index is kept for the next clear.
			iWaitThread=myServiceObject.Ctl.SetWaitOperation(waitHandle,false,-1);
			/*
			[ Monitor specific: End ]
			*/
			
			return 0;
		}
	}
}
