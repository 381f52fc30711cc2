/*
 * A form whose buttons each send a control code to the service through Module1.NotifyService;
 * EnableControls sets which buttons can be clicked from the accepted-controls mask in
 * Module1.m_Controls and the mode from Module1.GetServiceMode.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Ralnorix.ServiceToolkit;

partial class frmSimulator : System.Windows.Forms.Form
{
	Button cmdPause;
	Button cmdContinue;
	Button cmdStop;
	Button cmdShutdown;
	Label label1;
	Label lblStatus;
	Label label2;
	Label lblServiceName;
	Label lblCopyright;
	System.ComponentModel.Container components;
	
	public frmSimulator()
	{
		InitializeComponent();
	}
	
	public unsafe void EnableControls()
	{
		uint currentState = (uint) Module1.GetServiceMode();
		uint controlsAccepted = (uint) Module1.m_Controls;
		// Pause and Continue start enabled on each call, then the mask or the mode can switch them
		// off; cmdShutdown is only ever turned off here, and cmdStop is never changed.
		cmdPause.Enabled = true;
		cmdContinue.Enabled = true;
		if ((controlsAccepted & (uint) ServiceControls.svcPauseAndContinue) == 0)
		{
			cmdPause.Enabled = false;
			cmdContinue.Enabled = false;
		}
		if ((controlsAccepted & (uint) ServiceControls.svcShutdown) == 0)
		{
			cmdShutdown.Enabled = false;
		}
		// Mode 4 leaves only Pause usable and mode 7 only Continue; other modes keep what the mask
		// allowed.
		switch (currentState)
		{
			case 4:
				cmdContinue.Enabled = false;
				break;
			
			case 7:
				cmdPause.Enabled = false;
				break;
			
			default:
				break;
		}
	}
	
	protected override void Dispose(bool disposing)
	{
		if (disposing)
		{
			if (components != null)
			{
				components.Dispose();
			}
		}
		
		base.Dispose (disposing);
	}
	
	unsafe void cmdStop_Click(System.Object sender, System.EventArgs e)
	{
		Module1.NotifyService(Module1._Module, 1u, 0u, 0, 0);
	}
	
	unsafe void cmdContinue_Click(System.Object sender, System.EventArgs e)
	{
		Module1.NotifyService(Module1._Module, 3u, 0u, 0, 0);
	}
	
	unsafe void cmdPause_Click(System.Object sender, System.EventArgs e)
	{
		Module1.NotifyService(Module1._Module, 2u, 0u, 0, 0);
	}
	
	unsafe void cmdShutdown_Click(System.Object sender, System.EventArgs e)
	{
		Module1.NotifyService(Module1._Module, 5u, 0u, 0, 0);
	}
	
	/// <summary>
	/// Passing false skips disposing components and runs only the base cleanup; finalization is
	/// suppressed first.
	/// </summary>
	public void FinalizeForm()
	{
		System.GC.SuppressFinalize(this);
		Dispose(false);
	}
}
