using System;
using System.Reflection;
using System.Windows.Forms;

partial class frmSimulator
{
	void InitializeComponent()
	{
		components = new System.ComponentModel.Container();
		label1 = new Label { Text = "Service:", Location = new System.Drawing.Point(12, 12), AutoSize = true };
		lblServiceName = new Label { Text = Module1.ServiceName, Location = new System.Drawing.Point(80, 12), AutoSize = true };
		label2 = new Label { Text = "Status:", Location = new System.Drawing.Point(12, 36), AutoSize = true };
		lblStatus = new Label { Location = new System.Drawing.Point(80, 36), AutoSize = true };
		object[] copyright = Module1.ServiceObject.GetType().Assembly.GetCustomAttributes(typeof(AssemblyCopyrightAttribute), false);
		lblCopyright = new Label { Text = copyright.Length == 0 ? "" : ((AssemblyCopyrightAttribute)copyright[0]).Copyright, Location = new System.Drawing.Point(12, 96), Size = new System.Drawing.Size(340, 20) };
		cmdPause = new Button { Text = "Pause", Location = new System.Drawing.Point(12, 62) };
		cmdContinue = new Button { Text = "Continue", Location = new System.Drawing.Point(96, 62) };
		cmdStop = new Button { Text = "Stop", Location = new System.Drawing.Point(180, 62) };
		cmdShutdown = new Button { Text = "Shutdown", Location = new System.Drawing.Point(264, 62) };
		cmdPause.Click += cmdPause_Click;
		cmdContinue.Click += cmdContinue_Click;
		cmdStop.Click += cmdStop_Click;
		cmdShutdown.Click += cmdShutdown_Click;
		Controls.AddRange(new Control[] { label1, lblServiceName, label2, lblStatus, cmdPause, cmdContinue, cmdStop, cmdShutdown, lblCopyright });
		ClientSize = new System.Drawing.Size(356, 124);
		FormBorderStyle = FormBorderStyle.FixedDialog;
		MaximizeBox = false;
		Text = "Service Simulator";
	}

	/// <summary>
	/// Shows the state and the controls it allows, on the form's own thread; Stopped closes the
	/// window.
	/// </summary>
	public void UpdateStatus(int state)
	{
		if (InvokeRequired)
		{
			BeginInvoke(new Action<int>(UpdateStatus), state);
			return;
		}
		lblStatus.Text = Module1.StateNames[state];
		EnableControls();
		if (state == 1)
		{
			Close();
		}
	}
}
