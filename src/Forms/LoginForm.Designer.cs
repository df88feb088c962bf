using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace CrmSynchAddIn.Forms
{
	public partial class LoginForm
	{
		private PictureBox _picSpinner;
		private BackgroundWorker _bw;
		private IContainer components;
		internal TextBox txtPassword;
		internal Label Label2;
		internal TextBox txtUserName;
		internal Label Label1;
		internal Button btnOK;
		internal Button btnCancel;

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			ComponentResourceManager resources = new ComponentResourceManager(typeof(LoginForm));
			txtPassword = new TextBox();
			Label2 = new Label();
			txtUserName = new TextBox();
			Label1 = new Label();
			btnOK = new Button();
			btnCancel = new Button();
			_picSpinner = new PictureBox();
			_bw = new BackgroundWorker();
			((ISupportInitialize)_picSpinner).BeginInit();
			SuspendLayout();
			//
			// txtPassword
			//
			txtPassword.Location = new Point(98, 48);
			txtPassword.Name = "txtPassword";
			txtPassword.PasswordChar = '*';
			txtPassword.Size = new Size(176, 20);
			txtPassword.TabIndex = 3;
			//
			// Label2
			//
			Label2.Location = new Point(18, 48);
			Label2.Name = "Label2";
			Label2.Size = new Size(72, 16);
			Label2.TabIndex = 2;
			Label2.Text = "&Password";
			//
			// txtUserName
			//
			txtUserName.Location = new Point(98, 16);
			txtUserName.Name = "txtUserName";
			txtUserName.Size = new Size(176, 20);
			txtUserName.TabIndex = 1;
			//
			// Label1
			//
			Label1.Location = new Point(18, 16);
			Label1.Name = "Label1";
			Label1.Size = new Size(72, 16);
			Label1.TabIndex = 0;
			Label1.Text = "&User Name";
			//
			// btnOK
			//
			btnOK.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
			btnOK.Location = new Point(98, 83);
			btnOK.Name = "btnOK";
			btnOK.Size = new Size(75, 23);
			btnOK.TabIndex = 4;
			btnOK.Text = "OK";
			//
			// btnCancel
			//
			btnCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
			btnCancel.DialogResult = DialogResult.Cancel;
			btnCancel.Location = new Point(186, 83);
			btnCancel.Name = "btnCancel";
			btnCancel.Size = new Size(75, 23);
			btnCancel.TabIndex = 5;
			btnCancel.Text = "Cancel";
			//
			// _picSpinner
			//
			_picSpinner.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
			_picSpinner.Image = (Image)resources.GetObject("_picSpinner.Image");
			_picSpinner.Location = new Point(30, 86);
			_picSpinner.Name = "_picSpinner";
			_picSpinner.Size = new Size(16, 16);
			_picSpinner.TabIndex = 6;
			_picSpinner.TabStop = false;
			//
			// _bw
			//
			_bw.WorkerSupportsCancellation = true;
			//
			// LoginForm
			//
			AcceptButton = btnOK;
			AutoScaleBaseSize = new Size(5, 13);
			CancelButton = btnCancel;
			ClientSize = new Size(292, 123);
			Controls.Add(_picSpinner);
			Controls.Add(btnCancel);
			Controls.Add(btnOK);
			Controls.Add(txtPassword);
			Controls.Add(txtUserName);
			Controls.Add(Label2);
			Controls.Add(Label1);
			FormBorderStyle = FormBorderStyle.FixedToolWindow;
			Name = "LoginForm";
			StartPosition = FormStartPosition.CenterParent;
			Text = "CRM Sync Login";
			((ISupportInitialize)_picSpinner).EndInit();
			ResumeLayout(false);
			PerformLayout();
		}
	}
}
