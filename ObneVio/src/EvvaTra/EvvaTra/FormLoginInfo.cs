/*
 * Repository login dialog. The caller sets ServerName, Database and RememberUserName, calls
 * InitDialog to copy them onto the labels and check box, shows the form, and then reads UserName,
 * Password and RememberUserName from the controls.
 */
using System;
using System.Windows.Forms;

namespace ObneVio.EvvaTra.EvvaTra
{
	/// <summary>
	/// Asks for the repository user name and password for the server and database shown.
	/// </summary>
	internal class FormLoginInfo : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label lblServer;
		private System.Windows.Forms.Label lblServerName;
		private System.Windows.Forms.Label lblDatabase;
		private System.Windows.Forms.Label lblDatabaseName;
		private System.Windows.Forms.Label lblUserName;
		private System.Windows.Forms.TextBox txtUserName;
		private System.Windows.Forms.Label lblPassword;
		private System.Windows.Forms.TextBox txtPassword;
		private System.Windows.Forms.CheckBox chkRemember;
		private System.Windows.Forms.Button btnAccept;
		private System.Windows.Forms.Button btnCancel;
		private string m_strServerName;
		private string m_strDatabase;
		private bool m_bRememberUserName;

		public FormLoginInfo()
		{
			InitializeComponent();
		}

		private void InitializeComponent()
		{
			this.lblServer = new System.Windows.Forms.Label();
			this.lblServerName = new System.Windows.Forms.Label();
			this.lblDatabase = new System.Windows.Forms.Label();
			this.lblDatabaseName = new System.Windows.Forms.Label();
			this.lblUserName = new System.Windows.Forms.Label();
			this.txtUserName = new System.Windows.Forms.TextBox();
			this.lblPassword = new System.Windows.Forms.Label();
			this.txtPassword = new System.Windows.Forms.TextBox();
			this.chkRemember = new System.Windows.Forms.CheckBox();
			this.btnAccept = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.lblServer.Location = new System.Drawing.Point(8, 8);
			this.lblServer.Name = "lblServer";
			this.lblServer.Size = new System.Drawing.Size(80, 16);
			this.lblServer.Text = "Server:";
			this.lblServerName.Location = new System.Drawing.Point(96, 8);
			this.lblServerName.Name = "lblServerName";
			this.lblServerName.Size = new System.Drawing.Size(168, 16);
			this.lblDatabase.Location = new System.Drawing.Point(8, 32);
			this.lblDatabase.Name = "lblDatabase";
			this.lblDatabase.Size = new System.Drawing.Size(80, 16);
			this.lblDatabase.Text = "Repository:";
			this.lblDatabaseName.Location = new System.Drawing.Point(96, 32);
			this.lblDatabaseName.Name = "lblDatabaseName";
			this.lblDatabaseName.Size = new System.Drawing.Size(168, 16);
			this.lblUserName.Location = new System.Drawing.Point(8, 60);
			this.lblUserName.Name = "lblUserName";
			this.lblUserName.Size = new System.Drawing.Size(80, 16);
			this.lblUserName.Text = "User name:";
			this.txtUserName.Location = new System.Drawing.Point(96, 56);
			this.txtUserName.Name = "txtUserName";
			this.txtUserName.Size = new System.Drawing.Size(168, 20);
			this.txtUserName.TabIndex = 0;
			this.lblPassword.Location = new System.Drawing.Point(8, 88);
			this.lblPassword.Name = "lblPassword";
			this.lblPassword.Size = new System.Drawing.Size(80, 16);
			this.lblPassword.Text = "Password:";
			this.txtPassword.Location = new System.Drawing.Point(96, 84);
			this.txtPassword.Name = "txtPassword";
			this.txtPassword.PasswordChar = '*';
			this.txtPassword.Size = new System.Drawing.Size(168, 20);
			this.txtPassword.TabIndex = 1;
			this.chkRemember.Location = new System.Drawing.Point(96, 112);
			this.chkRemember.Name = "chkRemember";
			this.chkRemember.Size = new System.Drawing.Size(168, 20);
			this.chkRemember.TabIndex = 2;
			this.chkRemember.Text = "Remember my login";
			this.btnAccept.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnAccept.Location = new System.Drawing.Point(96, 144);
			this.btnAccept.Name = "btnAccept";
			this.btnAccept.Size = new System.Drawing.Size(80, 24);
			this.btnAccept.TabIndex = 3;
			this.btnAccept.Text = "OK";
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.Location = new System.Drawing.Point(184, 144);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(80, 24);
			this.btnCancel.TabIndex = 4;
			this.btnCancel.Text = "Cancel";
			this.AcceptButton = this.btnAccept;
			this.CancelButton = this.btnCancel;
			this.ClientSize = new System.Drawing.Size(272, 176);
			this.Controls.Add(this.lblServer);
			this.Controls.Add(this.lblServerName);
			this.Controls.Add(this.lblDatabase);
			this.Controls.Add(this.lblDatabaseName);
			this.Controls.Add(this.lblUserName);
			this.Controls.Add(this.txtUserName);
			this.Controls.Add(this.lblPassword);
			this.Controls.Add(this.txtPassword);
			this.Controls.Add(this.chkRemember);
			this.Controls.Add(this.btnAccept);
			this.Controls.Add(this.btnCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Repository Login";
			this.ResumeLayout(false);
		}

		public string ServerName
		{
			set { m_strServerName = value; }
		}

		public string Database
		{
			set { m_strDatabase = value; }
		}

		public string UserName
		{
			get { return txtUserName.Text; }
		}

		public string Password
		{
			get { return txtPassword.Text; }
		}

		/// <summary>
		/// The getter reads the check box as the user left it. The setter only stores a start
		/// value, which reaches the box in InitDialog.
		/// </summary>
		public bool RememberUserName
		{
			get { return chkRemember.Checked; }
			set { m_bRememberUserName = value; }
		}

		/// <summary>
		/// Values set after this call do not show until it is called again.
		/// </summary>
		public void InitDialog()
		{
			this.lblServerName.Text = m_strServerName;
			this.lblDatabaseName.Text = m_strDatabase;
			this.chkRemember.Checked = m_bRememberUserName;
		}
	}
}
