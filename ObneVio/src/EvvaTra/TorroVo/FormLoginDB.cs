/*
 * Collects the server, repository, repository type and login. Only Database can be preset, and
 * InitDialog copies it into its box and selects the first type before the form is shown. All
 * getters read the controls at the moment they are called.
 */
using System;
using System.Windows.Forms;

namespace ObneVio.EvvaTra.TorroVo
{
	/// <summary>
	/// Asks for the repository, its server, its kind and the login. An empty server name is
	/// allowed: FormSettings then looks the repository up among all it can reach.
	/// </summary>
	internal class FormLoginDB : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label lblServerName;
		private System.Windows.Forms.TextBox txtServerName;
		private System.Windows.Forms.Label lblDatabase;
		private System.Windows.Forms.TextBox txtDatabase;
		private System.Windows.Forms.Label lblDatabaseType;
		private System.Windows.Forms.ComboBox cmbDatabaseType;
		private System.Windows.Forms.Label lblUserName;
		private System.Windows.Forms.TextBox txtUserName;
		private System.Windows.Forms.Label lblPassword;
		private System.Windows.Forms.TextBox txtPassword;
		private System.Windows.Forms.Button btnAccept;
		private System.Windows.Forms.Button btnCancel;
		private string m_strDatabase;

		public FormLoginDB()
		{
			InitializeComponent();
		}

		private void InitializeComponent()
		{
			this.lblServerName = new System.Windows.Forms.Label();
			this.txtServerName = new System.Windows.Forms.TextBox();
			this.lblDatabase = new System.Windows.Forms.Label();
			this.txtDatabase = new System.Windows.Forms.TextBox();
			this.lblDatabaseType = new System.Windows.Forms.Label();
			this.cmbDatabaseType = new System.Windows.Forms.ComboBox();
			this.lblUserName = new System.Windows.Forms.Label();
			this.txtUserName = new System.Windows.Forms.TextBox();
			this.lblPassword = new System.Windows.Forms.Label();
			this.txtPassword = new System.Windows.Forms.TextBox();
			this.btnAccept = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.lblServerName.Location = new System.Drawing.Point(8, 12);
			this.lblServerName.Name = "lblServerName";
			this.lblServerName.Size = new System.Drawing.Size(96, 16);
			this.lblServerName.Text = "Server:";
			this.txtServerName.Location = new System.Drawing.Point(112, 8);
			this.txtServerName.Name = "txtServerName";
			this.txtServerName.Size = new System.Drawing.Size(168, 20);
			this.txtServerName.TabIndex = 0;
			this.lblDatabase.Location = new System.Drawing.Point(8, 40);
			this.lblDatabase.Name = "lblDatabase";
			this.lblDatabase.Size = new System.Drawing.Size(96, 16);
			this.lblDatabase.Text = "Repository:";
			this.txtDatabase.Location = new System.Drawing.Point(112, 36);
			this.txtDatabase.Name = "txtDatabase";
			this.txtDatabase.Size = new System.Drawing.Size(168, 20);
			this.txtDatabase.TabIndex = 1;
			this.lblDatabaseType.Location = new System.Drawing.Point(8, 68);
			this.lblDatabaseType.Name = "lblDatabaseType";
			this.lblDatabaseType.Size = new System.Drawing.Size(96, 16);
			this.lblDatabaseType.Text = "Type:";
			this.cmbDatabaseType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cmbDatabaseType.Items.AddRange(new object[] { "Standalone", "SMDB" });
			this.cmbDatabaseType.Location = new System.Drawing.Point(112, 64);
			this.cmbDatabaseType.Name = "cmbDatabaseType";
			this.cmbDatabaseType.Size = new System.Drawing.Size(168, 21);
			this.cmbDatabaseType.TabIndex = 2;
			this.lblUserName.Location = new System.Drawing.Point(8, 96);
			this.lblUserName.Name = "lblUserName";
			this.lblUserName.Size = new System.Drawing.Size(96, 16);
			this.lblUserName.Text = "User name:";
			this.txtUserName.Location = new System.Drawing.Point(112, 92);
			this.txtUserName.Name = "txtUserName";
			this.txtUserName.Size = new System.Drawing.Size(168, 20);
			this.txtUserName.TabIndex = 3;
			this.lblPassword.Location = new System.Drawing.Point(8, 124);
			this.lblPassword.Name = "lblPassword";
			this.lblPassword.Size = new System.Drawing.Size(96, 16);
			this.lblPassword.Text = "Password:";
			this.txtPassword.Location = new System.Drawing.Point(112, 120);
			this.txtPassword.Name = "txtPassword";
			this.txtPassword.PasswordChar = '*';
			this.txtPassword.Size = new System.Drawing.Size(168, 20);
			this.txtPassword.TabIndex = 4;
			this.btnAccept.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnAccept.Location = new System.Drawing.Point(112, 152);
			this.btnAccept.Name = "btnAccept";
			this.btnAccept.Size = new System.Drawing.Size(80, 24);
			this.btnAccept.TabIndex = 5;
			this.btnAccept.Text = "OK";
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.Location = new System.Drawing.Point(200, 152);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(80, 24);
			this.btnCancel.TabIndex = 6;
			this.btnCancel.Text = "Cancel";
			this.AcceptButton = this.btnAccept;
			this.CancelButton = this.btnCancel;
			this.ClientSize = new System.Drawing.Size(288, 184);
			this.Controls.Add(this.lblServerName);
			this.Controls.Add(this.txtServerName);
			this.Controls.Add(this.lblDatabase);
			this.Controls.Add(this.txtDatabase);
			this.Controls.Add(this.lblDatabaseType);
			this.Controls.Add(this.cmbDatabaseType);
			this.Controls.Add(this.lblUserName);
			this.Controls.Add(this.txtUserName);
			this.Controls.Add(this.lblPassword);
			this.Controls.Add(this.txtPassword);
			this.Controls.Add(this.btnAccept);
			this.Controls.Add(this.btnCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Repository Login";
			this.ResumeLayout(false);
		}

		public string Database
		{
			get { return txtDatabase.Text; }
			set { m_strDatabase = value; }
		}

		public string ServerName
		{
			get { return txtServerName.Text; }
		}

		public string DatabaseType
		{
			// The list is a DropDownList, so after InitDialog this returns "Standalone" or "SMDB",
			// never free text.
			get { return cmbDatabaseType.Text; }
		}

		public string UserName
		{
			get { return txtUserName.Text; }
		}

		public string Password
		{
			get { return txtPassword.Text; }
		}

		public void InitDialog()
		{
			this.txtDatabase.Text = m_strDatabase;
			// Index 0 is "Standalone"; without this call the type text would be empty.
			this.cmbDatabaseType.SelectedIndex = 0;
		}
	}
}
