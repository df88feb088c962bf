using System;
using System.Windows.Forms;
using System.ComponentModel;
using CrmSynchAddIn;
using CrmSynchAddIn.Properties;

namespace CrmSynchAddIn.Forms
{
	/// <summary>
	/// User login form
	/// </summary>
	public partial class LoginForm : Form
	{
		// ********************************************************************
		/// <summary>
		/// LoginForm constructor
		/// </summary>
		public LoginForm()
		{
			InitializeComponent();

			Load += LoginFormLoad;
			Closing += LoginFormClosing;

			btnOK.Click += BtnOKClick;
			btnCancel.Click += BtnCancelClick;

			_bw.DoWork += BwDoWork;
			_bw.RunWorkerCompleted += BwRunWorkerCompleted;
		}
		// ********************************************************************
		/// <summary>
		/// Set True to prompt user if login is made with a different userName
		/// </summary>
		internal bool PromptOnChange = true;
		/// <summary>
		/// Set True if login was for a new user
		/// </summary>
		internal Boolean ChangeAcct = false;
		// ********************************************************************
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">clean flag</param>
		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}
		/// <summary>
		/// OK button click event handler
		/// </summary>
		/// <param name="sender">event sender</param>
		/// <param name="e">event data</param>
		private void BtnOKClick(object sender, EventArgs e)
		{
			// Validate credentials
			if (string.IsNullOrEmpty(txtUserName.Text))
			{
				MessageBox.Show(this, Resources.prompt_user_name, Resources.app_name, MessageBoxButtons.OK, MessageBoxIcon.Warning);
				txtUserName.Focus();
			}
			else if (string.IsNullOrEmpty(txtPassword.Text))
			{
				MessageBox.Show(this, Resources.prompt_password, Resources.app_name, MessageBoxButtons.OK, MessageBoxIcon.Warning);
				txtPassword.Focus();
			}
			else ValidateLogin();
		}
		/// <summary>
		/// Cancel button click event handler
		/// </summary>
		/// <param name="sender">event sender</param>
		/// <param name="e">event data</param>
		private void BtnCancelClick(object sender, EventArgs e)
		{
			// Cancel only flags the worker; a login already sent still runs until the reply
			// arrives.
			_bw.CancelAsync();
			DialogResult = DialogResult.Cancel;
		}
		/// <summary>
		/// Form load event handler
		/// </summary>
		/// <param name="sender">event sender</param>
		/// <param name="e">event data</param>
		private void LoginFormLoad(object sender, EventArgs e)
		{
			// Stored credentials are filled in so a returning user can just press OK.
			txtUserName.Text = Globals.UserName;
			txtPassword.Text = Globals.Password;
			ShowSpinner(false);
		}
		/// <summary>
		/// Form closing event handler
		/// </summary>
		/// <param name="sender">event sender</param>
		/// <param name="e">event data</param>
		private void LoginFormClosing(object sender, CancelEventArgs e)
		{
			// Closing the form by any route flags the worker so a late reply does not act on the
			// closed dialog.
			_bw.CancelAsync();
		}
		/// <summary>
		/// Show/hide spinner on login button and refresh
		/// </summary>
		/// <param name="visible">visibility flag</param>
		private void ShowSpinner(bool visible)
		{
			_picSpinner.Visible = visible;
			// DoEvents lets the spinner repaint at once, before the worker starts or after it
			// ends.
			Application.DoEvents();
		}
		/// <summary>
		/// Validate login web service callproviding app login
		/// </summary>
		private void ValidateLogin()
		{
			ShowSpinner(true);
			// OK stays disabled until the reply arrives: the worker takes one login at a time.
			btnOK.Enabled = false;
			// The field values are copied into a struct here because the worker thread must not
			// read the text boxes.
			_bw.RunWorkerAsync(new LoginParams { UserName = txtUserName.Text, Password = txtPassword.Text });
		}
		/// <summary>
		/// Do work event handler with for login wauthentication
		/// </summary>
		/// <param name="sender">event sender</param>
		/// <param name="e">event data</param>
		private void BwDoWork(object sender, DoWorkEventArgs e)
		{
			LoginParams parms = (LoginParams)e.Argument;
			e.Result = Globals.Connect.SynchAction.Login(parms.UserName, parms.Password);
			// The call above cannot be interrupted, so cancellation is only noted after the reply
			// arrives and the completed handler then reports it as cancelled.
			if (_bw.CancellationPending) e.Cancel = true;
		}
		/// <summary>
		/// Do work completed event handler
		/// </summary>
		/// <param name="sender">event sender</param>
		/// <param name="e">event data</param>
		private void BwRunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
		{
			ShowSpinner(false);
			btnOK.Enabled = true;
			// If dialog was cancelled, probably waiting for login response after the form closed
			if (e.Cancelled) DialogResult = DialogResult.Cancel;
			// Otherwise process login response
			else
			{
				// Get login response
				string result = Convert.ToString(e.Result);
				switch (result)
				{
					case "success":
						// A successful login only counts as an account change when a different
						// user was already stored; a first login with no stored name never
						// prompts.
						if (PromptOnChange && !(string.IsNullOrEmpty(Globals.UserName)) && txtUserName.Text != Globals.UserName)
						{
							if (MessageBox.Show(this, string.Format(Resources.prompt_login_change, Environment.NewLine), Resources.app_name, MessageBoxButtons.OKCancel, MessageBoxIcon.Question) == DialogResult.Cancel)
							{
								// None keeps the dialog open so the user can enter other
								// credentials; the stored account is left untouched.
								DialogResult = DialogResult.None;
								return;
							}
							ChangeAcct = true; // Account changed for a different user
						}
						// The credentials are stored only after the service accepts them and any
						// account change is confirmed.
						Globals.UserName = txtUserName.Text;
						Globals.Password = txtPassword.Text;
						MessageBox.Show(this, Resources.login_succeeded, Resources.app_name, MessageBoxButtons.OK, MessageBoxIcon.Information);
						DialogResult = DialogResult.OK;
						break;
					// Any other response is an error
					default:
						// Any reply other than "success" is shown to the user as the error text,
						// and the dialog stays open.
						MessageBox.Show(this, result, Resources.app_name, MessageBoxButtons.OK, MessageBoxIcon.Warning);
						DialogResult = DialogResult.None;
						break;
				}
			}
		}
		#region Private declarations

		private struct LoginParams
		{
			public string UserName; // User account name
			public string Password; // Login password
		}
		#endregion
	}
}
