/*
 * Edits a DALVOTOSettings.LFSettings dataset through a two-tab dialog: a list of categories and
 * the SQL connection details stored in the first Settings row. The caller sets ServerName,
 * Database, UserName, Password and UserSettings, then calls InitDialog before showing the form.
 * InitDialog opens a repository connection, checks it for the IXHTE feature, fills both tabs and
 * only then wires the event handlers. Category edits go straight into the dataset rows through
 * FormFields dialogs. Database tab values are copied into the dataset by GatherDBSettings on OK or
 * Apply, and Apply also raises ApplyChanges with the dataset.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace ObneVio.EvvaTra.TorroVo
{
	/// <summary>
	///	This form allows the user to change the categories that are recognized by
	/// the IX DALVOTO Object.
	/// </summary>
	internal class FormSettings : System.Windows.Forms.Form
	{
		/// <summary>
		/// Subscribers receive the same LFSettings instance this form edits, not a copy made here.
		/// </summary>
		public delegate void ApplyHandler( DALVOTOSettings.LFSettings UserSettings );
		public event ApplyHandler ApplyChanges;

		// member vars are obvious

		private System.Windows.Forms.Button btnAccept;
		private System.Windows.Forms.Button btnCancel;
		private System.Windows.Forms.Button btnApply;
		private System.Windows.Forms.Button btnFields;
		private System.Windows.Forms.Button btnRemove;
		private System.Windows.Forms.Button btnNew;
		private System.Windows.Forms.Label lblCategories;
		private System.Windows.Forms.ListView lstCategories;
		private System.Windows.Forms.Button btnHelp;

		/// <summary>
		/// Opened in InitDialog and handed to FormFields. This form terminates it when the
		/// license check fails and when the form is disposed.
		/// </summary>
		private LFSO83Lib.LFConnection m_lfconn;

		private string m_strDatabase;
		private string m_strUserName;
		private string m_strServerName;
		private string m_strPassword;

		/// <summary>
		/// Supplied by the caller and edited in place; most code reads Settings[0], so it needs at
		/// least one Settings row before InitDialog runs.
		/// </summary>
		private DALVOTOSettings.LFSettings	m_UserSettings;
		private System.Windows.Forms.TabControl tabControl1;
		private System.Windows.Forms.TabPage m_ctrlTabCategories;
		private System.Windows.Forms.TabPage m_ctrlTabDatabase;
		private System.Windows.Forms.Label labelDBServer;
		private System.Windows.Forms.TextBox txtDBServer;
		private System.Windows.Forms.Label labelDBDatabase;
		private System.Windows.Forms.TextBox txtDBDatabase;
		private System.Windows.Forms.GroupBox groupDBConnection;
		private System.Windows.Forms.RadioButton radioDBWA;
		private System.Windows.Forms.RadioButton radioDBAskUserForLogin;
		private System.Windows.Forms.RadioButton radioDBSaveLogin;
		private System.Windows.Forms.Label labelDBUserName;
		private System.Windows.Forms.TextBox txtDBUserName;
		private System.Windows.Forms.Label labelDBPassword1;
		private System.Windows.Forms.TextBox txtDBPassword1;
		private System.Windows.Forms.Label labelDBPassword2;
		private System.Windows.Forms.TextBox txtDBPassword2;
		private System.Windows.Forms.Button btnDBPrepare;
		private System.ComponentModel.Container components;
		/// <summary>
		/// Set when either password box is edited, and cleared after an Apply. GatherDBSettings
		/// encrypts and stores the typed password only while this is true, so the text InitDialog
		/// puts in the boxes never overwrites a stored password.
		/// </summary>
		bool m_bUpdatePassword;

		public FormSettings()
		{
			InitializeComponent();
		}

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            // Ends the repository session that InitDialog opened.
            if (disposing && m_lfconn != null)
            {
                m_lfconn.Terminate();
                m_lfconn = null;
            }
            base.Dispose(disposing);
        }

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormSettings));
			this.btnAccept = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.btnApply = new System.Windows.Forms.Button();
			this.btnFields = new System.Windows.Forms.Button();
			this.btnRemove = new System.Windows.Forms.Button();
			this.btnNew = new System.Windows.Forms.Button();
			this.lblCategories = new System.Windows.Forms.Label();
			this.lstCategories = new System.Windows.Forms.ListView();
			this.btnHelp = new System.Windows.Forms.Button();
			this.tabControl1 = new System.Windows.Forms.TabControl();
			this.m_ctrlTabCategories = new System.Windows.Forms.TabPage();
			this.m_ctrlTabDatabase = new System.Windows.Forms.TabPage();
			this.btnDBPrepare = new System.Windows.Forms.Button();
			this.groupDBConnection = new System.Windows.Forms.GroupBox();
			this.txtDBPassword2 = new System.Windows.Forms.TextBox();
			this.labelDBPassword2 = new System.Windows.Forms.Label();
			this.txtDBPassword1 = new System.Windows.Forms.TextBox();
			this.labelDBPassword1 = new System.Windows.Forms.Label();
			this.txtDBUserName = new System.Windows.Forms.TextBox();
			this.labelDBUserName = new System.Windows.Forms.Label();
			this.radioDBSaveLogin = new System.Windows.Forms.RadioButton();
			this.radioDBAskUserForLogin = new System.Windows.Forms.RadioButton();
			this.radioDBWA = new System.Windows.Forms.RadioButton();
			this.txtDBDatabase = new System.Windows.Forms.TextBox();
			this.labelDBDatabase = new System.Windows.Forms.Label();
			this.txtDBServer = new System.Windows.Forms.TextBox();
			this.labelDBServer = new System.Windows.Forms.Label();
			this.tabControl1.SuspendLayout();
			this.m_ctrlTabCategories.SuspendLayout();
			this.m_ctrlTabDatabase.SuspendLayout();
			this.groupDBConnection.SuspendLayout();
			this.SuspendLayout();
			// 
			// btnAccept
			// 
			this.btnAccept.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnAccept.Location = new System.Drawing.Point( 72, 360 );
			this.btnAccept.Name = "btnAccept";
			this.btnAccept.Size = new System.Drawing.Size( 80, 24 );
			this.btnAccept.TabIndex = 10;
			this.btnAccept.Text = "OK";
			// 
			// btnCancel
			// 
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.Location = new System.Drawing.Point( 160, 360 );
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size( 80, 24 );
			this.btnCancel.TabIndex = 11;
			this.btnCancel.Text = "Cancel";
			// 
			// btnApply
			// 
			this.btnApply.Location = new System.Drawing.Point( 248, 360 );
			this.btnApply.Name = "btnApply";
			this.btnApply.Size = new System.Drawing.Size( 80, 24 );
			this.btnApply.TabIndex = 12;
			this.btnApply.Text = "Apply";
			// 
			// btnFields
			// 
			this.btnFields.Location = new System.Drawing.Point( 120, 272 );
			this.btnFields.Name = "btnFields";
			this.btnFields.Size = new System.Drawing.Size( 104, 24 );
			this.btnFields.TabIndex = 8;
			this.btnFields.Text = "Properties...";
			// 
			// btnRemove
			// 
			this.btnRemove.Location = new System.Drawing.Point( 232, 272 );
			this.btnRemove.Name = "btnRemove";
			this.btnRemove.Size = new System.Drawing.Size( 104, 24 );
			this.btnRemove.TabIndex = 10;
			this.btnRemove.Text = "Remove";
			// 
			// btnNew
			// 
			this.btnNew.Location = new System.Drawing.Point( 8, 272 );
			this.btnNew.Name = "btnNew";
			this.btnNew.Size = new System.Drawing.Size( 104, 24 );
			this.btnNew.TabIndex = 6;
			this.btnNew.Text = "Add...";
			// 
			// lblCategories
			// 
			this.lblCategories.Location = new System.Drawing.Point( 8, 8 );
			this.lblCategories.Name = "lblCategories";
			this.lblCategories.Size = new System.Drawing.Size( 352, 24 );
			this.lblCategories.TabIndex = 1;
			this.lblCategories.Text = "Documents will be identified as belonging to one of these categories:";
			// 
			// lstCategories
			// 
			this.lstCategories.FullRowSelect = true;
			this.lstCategories.HideSelection = false;
			this.lstCategories.Location = new System.Drawing.Point( 8, 40 );
			this.lstCategories.MultiSelect = false;
			this.lstCategories.Name = "lstCategories";
			this.lstCategories.Size = new System.Drawing.Size( 384, 224 );
			this.lstCategories.TabIndex = 4;
			this.lstCategories.UseCompatibleStateImageBehavior = false;
			this.lstCategories.View = System.Windows.Forms.View.Details;
			// 
			// btnHelp
			// 
			this.btnHelp.Location = new System.Drawing.Point( 336, 360 );
			this.btnHelp.Name = "btnHelp";
			this.btnHelp.Size = new System.Drawing.Size( 80, 24 );
			this.btnHelp.TabIndex = 14;
			this.btnHelp.Text = "Help";
			// 
			// tabControl1
			// 
			this.tabControl1.Controls.Add( this.m_ctrlTabCategories );
			this.tabControl1.Controls.Add( this.m_ctrlTabDatabase );
			this.tabControl1.Location = new System.Drawing.Point( 8, 8 );
			this.tabControl1.Name = "tabControl1";
			this.tabControl1.SelectedIndex = 0;
			this.tabControl1.Size = new System.Drawing.Size( 408, 328 );
			this.tabControl1.TabIndex = 17;
			// 
			// m_ctrlTabCategories
			// 
			this.m_ctrlTabCategories.Controls.Add( this.btnFields );
			this.m_ctrlTabCategories.Controls.Add( this.btnRemove );
			this.m_ctrlTabCategories.Controls.Add( this.btnNew );
			this.m_ctrlTabCategories.Controls.Add( this.lblCategories );
			this.m_ctrlTabCategories.Controls.Add( this.lstCategories );
			this.m_ctrlTabCategories.Location = new System.Drawing.Point( 4, 22 );
			this.m_ctrlTabCategories.Name = "m_ctrlTabCategories";
			this.m_ctrlTabCategories.Size = new System.Drawing.Size( 400, 302 );
			this.m_ctrlTabCategories.TabIndex = 0;
			this.m_ctrlTabCategories.Text = "Categories";
			// 
			// m_ctrlTabDatabase
			// 
			this.m_ctrlTabDatabase.Controls.Add( this.btnDBPrepare );
			this.m_ctrlTabDatabase.Controls.Add( this.groupDBConnection );
			this.m_ctrlTabDatabase.Controls.Add( this.txtDBDatabase );
			this.m_ctrlTabDatabase.Controls.Add( this.labelDBDatabase );
			this.m_ctrlTabDatabase.Controls.Add( this.txtDBServer );
			this.m_ctrlTabDatabase.Controls.Add( this.labelDBServer );
			this.m_ctrlTabDatabase.Location = new System.Drawing.Point( 4, 22 );
			this.m_ctrlTabDatabase.Name = "m_ctrlTabDatabase";
			this.m_ctrlTabDatabase.Size = new System.Drawing.Size( 400, 302 );
			this.m_ctrlTabDatabase.TabIndex = 1;
			this.m_ctrlTabDatabase.Text = "Database Information";
			// 
			// btnDBPrepare
			// 
			this.btnDBPrepare.Location = new System.Drawing.Point( 272, 272 );
			this.btnDBPrepare.Name = "btnDBPrepare";
			this.btnDBPrepare.Size = new System.Drawing.Size( 120, 24 );
			this.btnDBPrepare.TabIndex = 5;
			this.btnDBPrepare.Text = "Prepare Database";
			// 
			// groupDBConnection
			// 
			this.groupDBConnection.Controls.Add( this.txtDBPassword2 );
			this.groupDBConnection.Controls.Add( this.labelDBPassword2 );
			this.groupDBConnection.Controls.Add( this.txtDBPassword1 );
			this.groupDBConnection.Controls.Add( this.labelDBPassword1 );
			this.groupDBConnection.Controls.Add( this.txtDBUserName );
			this.groupDBConnection.Controls.Add( this.labelDBUserName );
			this.groupDBConnection.Controls.Add( this.radioDBSaveLogin );
			this.groupDBConnection.Controls.Add( this.radioDBAskUserForLogin );
			this.groupDBConnection.Controls.Add( this.radioDBWA );
			this.groupDBConnection.Location = new System.Drawing.Point( 8, 72 );
			this.groupDBConnection.Name = "groupDBConnection";
			this.groupDBConnection.Size = new System.Drawing.Size( 384, 192 );
			this.groupDBConnection.TabIndex = 4;
			this.groupDBConnection.TabStop = false;
			this.groupDBConnection.Text = "Database Connection";
			// 
			// txtDBPassword2
			// 
			this.txtDBPassword2.Location = new System.Drawing.Point( 184, 160 );
			this.txtDBPassword2.Name = "txtDBPassword2";
			this.txtDBPassword2.PasswordChar = '*';
			this.txtDBPassword2.Size = new System.Drawing.Size( 160, 20 );
			this.txtDBPassword2.TabIndex = 8;
			// 
			// labelDBPassword2
			// 
			this.labelDBPassword2.Location = new System.Drawing.Point( 32, 168 );
			this.labelDBPassword2.Name = "labelDBPassword2";
			this.labelDBPassword2.Size = new System.Drawing.Size( 136, 16 );
			this.labelDBPassword2.TabIndex = 7;
			this.labelDBPassword2.Text = "Retype password:";
			// 
			// txtDBPassword1
			// 
			this.txtDBPassword1.Location = new System.Drawing.Point( 184, 128 );
			this.txtDBPassword1.Name = "txtDBPassword1";
			this.txtDBPassword1.PasswordChar = '*';
			this.txtDBPassword1.Size = new System.Drawing.Size( 160, 20 );
			this.txtDBPassword1.TabIndex = 6;
			// 
			// labelDBPassword1
			// 
			this.labelDBPassword1.Location = new System.Drawing.Point( 32, 136 );
			this.labelDBPassword1.Name = "labelDBPassword1";
			this.labelDBPassword1.Size = new System.Drawing.Size( 136, 16 );
			this.labelDBPassword1.TabIndex = 5;
			this.labelDBPassword1.Text = "Password:";
			// 
			// txtDBUserName
			// 
			this.txtDBUserName.Location = new System.Drawing.Point( 136, 96 );
			this.txtDBUserName.Name = "txtDBUserName";
			this.txtDBUserName.Size = new System.Drawing.Size( 208, 20 );
			this.txtDBUserName.TabIndex = 4;
			// 
			// labelDBUserName
			// 
			this.labelDBUserName.Location = new System.Drawing.Point( 32, 104 );
			this.labelDBUserName.Name = "labelDBUserName";
			this.labelDBUserName.Size = new System.Drawing.Size( 88, 16 );
			this.labelDBUserName.TabIndex = 3;
			this.labelDBUserName.Text = "Name:";
			// 
			// radioDBSaveLogin
			// 
			this.radioDBSaveLogin.Location = new System.Drawing.Point( 16, 72 );
			this.radioDBSaveLogin.Name = "radioDBSaveLogin";
			this.radioDBSaveLogin.Size = new System.Drawing.Size( 344, 16 );
			this.radioDBSaveLogin.TabIndex = 2;
			this.radioDBSaveLogin.Text = "Use this user account:";
			// 
			// radioDBAskUserForLogin
			// 
			this.radioDBAskUserForLogin.Location = new System.Drawing.Point( 16, 48 );
			this.radioDBAskUserForLogin.Name = "radioDBAskUserForLogin";
			this.radioDBAskUserForLogin.Size = new System.Drawing.Size( 344, 16 );
			this.radioDBAskUserForLogin.TabIndex = 1;
			this.radioDBAskUserForLogin.Text = "Ask user for login information";
			// 
			// radioDBWA
			// 
			this.radioDBWA.Checked = true;
			this.radioDBWA.Location = new System.Drawing.Point( 16, 24 );
			this.radioDBWA.Name = "radioDBWA";
			this.radioDBWA.Size = new System.Drawing.Size( 344, 16 );
			this.radioDBWA.TabIndex = 0;
			this.radioDBWA.TabStop = true;
			this.radioDBWA.Text = "Use Windows Authentication/SSPI (recommended)";
			// 
			// txtDBDatabase
			// 
			this.txtDBDatabase.Location = new System.Drawing.Point( 128, 40 );
			this.txtDBDatabase.Name = "txtDBDatabase";
			this.txtDBDatabase.Size = new System.Drawing.Size( 248, 20 );
			this.txtDBDatabase.TabIndex = 3;
			// 
			// labelDBDatabase
			// 
			this.labelDBDatabase.Location = new System.Drawing.Point( 8, 48 );
			this.labelDBDatabase.Name = "labelDBDatabase";
			this.labelDBDatabase.Size = new System.Drawing.Size( 104, 16 );
			this.labelDBDatabase.TabIndex = 2;
			this.labelDBDatabase.Text = "SQL Database:";
			// 
			// txtDBServer
			// 
			this.txtDBServer.Location = new System.Drawing.Point( 128, 8 );
			this.txtDBServer.Name = "txtDBServer";
			this.txtDBServer.Size = new System.Drawing.Size( 248, 20 );
			this.txtDBServer.TabIndex = 1;
			// 
			// labelDBServer
			// 
			this.labelDBServer.Location = new System.Drawing.Point( 8, 16 );
			this.labelDBServer.Name = "labelDBServer";
			this.labelDBServer.Size = new System.Drawing.Size( 112, 16 );
			this.labelDBServer.TabIndex = 0;
			this.labelDBServer.Text = "SQL Server:";
			// 
			// FormSettings
			// 
			this.AcceptButton = this.btnAccept;
			this.AutoScaleBaseSize = new System.Drawing.Size( 5, 13 );
			this.CancelButton = this.btnCancel;
			this.ClientSize = new System.Drawing.Size( 426, 392 );
			this.Controls.Add( this.tabControl1 );
			this.Controls.Add( this.btnHelp );
			this.Controls.Add( this.btnApply );
			this.Controls.Add( this.btnCancel );
			this.Controls.Add( this.btnAccept );
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Icon = ((System.Drawing.Icon)( resources.GetObject( "$this.Icon" ) ) );
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "FormSettings";
			this.Text = "Obnevio Integration Express-DALVOTO";
			this.tabControl1.ResumeLayout( false );
			this.m_ctrlTabCategories.ResumeLayout( false );
			this.m_ctrlTabDatabase.ResumeLayout( false );
			this.m_ctrlTabDatabase.PerformLayout();
			this.groupDBConnection.ResumeLayout( false );
			this.groupDBConnection.PerformLayout();
			this.ResumeLayout( false );

		}
		#endregion

		/// <summary>
		/// Database
		/// </summary>
		public string Database
		{
			get{ return m_strDatabase; }
			set{ m_strDatabase = value; }
		}

		/// <summary>
		/// UserName
		/// </summary>
		public string UserName
		{
			get{ return m_strUserName; }
			set{ m_strUserName = value; }
		}

		/// <summary>
		/// Password
		/// </summary>
		public string Password
		{
			set{ m_strPassword = value; }
		}

		/// <summary>
		/// ServerName
		/// </summary>
		public string ServerName
		{
			get{ return m_strServerName; }
			set{ m_strServerName = value; }
		}

		/// <summary>
		/// UserSettings
		/// </summary>
		public DALVOTOSettings.LFSettings UserSettings
		{
			get{ return m_UserSettings; }
			set{ m_UserSettings = value; }
		}

		/// <summary>
		/// Must run after the connection and settings properties are set and before ShowDialog. A
		/// non-empty server name connects directly; an empty one searches the local database list
		/// for a case-insensitive name match and connects to the match.
		/// </summary>
		public void InitDialog()
		{
			this.Cursor = Cursors.WaitCursor;

			// Open a connection
			LFSO83Lib.LFApplication lfapp = new LFSO83Lib.LFApplicationClass();
			// Length is read without a null check, so ServerName must be set, even to an empty
			// string.
			if( m_strServerName.Length > 0 )
			{
				LFSO83Lib.LFDatabase db = lfapp.ConnectToDatabase( m_strDatabase, m_strServerName,
					m_strUserName, m_strPassword );
				m_lfconn = db.CurrentConnection;
			}
			else
			{
				LFSO83Lib.ILFCollection lfcoll = lfapp.GetAllDatabases( true );
				foreach( LFSO83Lib.ILFDatabase lfdb in lfcoll )
				{
					if( string.Compare( m_strDatabase, lfdb.Name, true ) == 0 )
					{
						m_lfconn = new LFSO83Lib.LFConnectionClass();
						m_lfconn.UserName = m_strUserName;
						m_lfconn.Password = m_strPassword;
						m_lfconn.Connect( (LFSO83Lib.LFDatabase) lfdb );
					}
				}
			}

			// If the DALVOTO feature is not licensed, don't continue
			LFSO83Lib.LFServer lfsvr = m_lfconn.Database.Server;
			// The connection is ended before throwing, so a failed license check leaves nothing
			// open for Dispose to clean up.
			if( !lfsvr.HasFeature( "IXHTE" ) )
			{
				m_lfconn.Terminate();
				m_lfconn = null;
				throw new Exception( "The specified server lacks the IXHTE license feature." );
			}

			DALVOTOSettings.LFSettings.SettingsRow sr = m_UserSettings.Settings[0];

			// Three equal columns share the list width; at the designed width of 384, each gets
			// 384 / 3 - 2 = 126 pixels.
			lstCategories.Columns.Add( TorroVo.GetString( "CategoryIDColumn" ),
				lstCategories.Width / 3 - 2, HorizontalAlignment.Left );
			lstCategories.Columns.Add( TorroVo.GetString( "CategoryNameColumn" ),
				lstCategories.Width / 3 - 2, HorizontalAlignment.Left );
			lstCategories.Columns.Add( TorroVo.GetString( "CategoryTemplateColumn" ),
				lstCategories.Width / 3 - 2, HorizontalAlignment.Left );

			// Holds the category marked IsDefault so it can be appended after the loop and show as
			// the last row.
			DALVOTOSettings.LFSettings.CategoryRow drDefCategory = null;
			foreach( DALVOTOSettings.LFSettings.CategoryRow cr in sr.GetCategoryRows() )
			{
				if( !cr.IsDefault )
				{
					// This is not the default (null) category
					//
					ListViewItem lvi = new ListViewItem( cr.CategoryID );
					// The Tag links each list row back to its dataset row; the properties, remove
					// and selection handlers all read it.
					lvi.Tag = cr;

					// Add the other column values: Category Name, Vector Template
					//
					if( !cr.IsCategoryNameNull() )
					{
						lvi.SubItems.Add( cr.CategoryName );
					}
					else
					{
						lvi.SubItems.Add( "" );
					}

					if( !cr.IsTemplateNull() )
					{
						lvi.SubItems.Add( cr.Template );
					}
					else
					{
						lvi.SubItems.Add( "" );
					}

					lstCategories.Items.Add( lvi );
				}
				else
				{
					// This is the default category - remember it and add it to
					// the list afterwards
					//
					drDefCategory = cr;
				}
			}

			// Add the default card afterwards, so that it will show up as the last item
			//
			if( drDefCategory != null )
			{
				// The default category's first column shows a localized label instead of its
				// CategoryID.
				ListViewItem lviNull = new ListViewItem( TorroVo.GetString( "DefaultCategoryDisplay" ) );
				lviNull.Tag = drDefCategory;

				// Add the other column values: Category Name, Vector Template
				//
				if( !drDefCategory.IsCategoryNameNull() )
				{
					lviNull.SubItems.Add( drDefCategory.CategoryName );
				}
				else
				{
					lviNull.SubItems.Add( "" );
				}

				if( !drDefCategory.IsTemplateNull() )
				{
					lviNull.SubItems.Add( drDefCategory.Template );
				}
				else
				{
					lviNull.SubItems.Add( "" );
				}

				lstCategories.Items.Add( lviNull );
			}

			this.Cursor = Cursors.Default;

			btnApply.Click += new EventHandler(OnApplyButtonClick);
			btnNew.Click += new EventHandler(OnNewButtonClick);
			btnRemove.Click += new EventHandler(OnRemoveButtonClick);
			btnFields.Click += new EventHandler(OnFieldsButtonClick);
			btnHelp.Click += new EventHandler(OnHelp);
			// Attached before the first item is selected, so that selection runs
			// OnCategoryActivate and sets the Remove and Properties buttons for that item.
			lstCategories.SelectedIndexChanged += new EventHandler(OnCategoryActivate);
			if( lstCategories.Items.Count > 0 )
			{
				lstCategories.Items[0].Selected = true;
			}
			else
			{
				// With no items there is no selection event, so the buttons are disabled here
				// directly.
				btnRemove.Enabled = false;
				btnFields.Enabled = false;
			}
			// Double-click and Enter (in OnCategoriesKeyDown) open the same properties dialog as
			// the Properties button.
			lstCategories.DoubleClick += new EventHandler(OnFieldsButtonClick);
			lstCategories.KeyDown += new KeyEventHandler(OnCategoriesKeyDown);
			lstCategories.GotFocus += new EventHandler(OnCategoriesFocus);
			lstCategories.LostFocus += new EventHandler(OnCategoriesFocus);

			// Database tab
			
			if( !sr.IsDBServerNull() && sr.DBServer.Length > 0 )
			{
				// This document server settings we've been using have the DB info

				txtDBServer.Text = sr.DBServer;
				// Database, user and login mode are read only when a server name is stored;
				// otherwise only the server box gets a default.
				txtDBDatabase.Text = sr.DBDatabase;
				// Figure which of the radio buttons to select
				//
				if( !sr.IsDBUserNull() && sr.DBUser.Length > 0 )
				{
					// Use this user account

					txtDBUserName.Text = sr.DBUser;
					// Both boxes get identical text so VerifyRequiredFields sees them match. The
					// TextChanged handlers are not attached yet, so this does not set
					// m_bUpdatePassword.
					txtDBPassword1.Text = "abcdefghi";
					txtDBPassword2.Text = "abcdefghi";
					m_bUpdatePassword = false;

					radioDBSaveLogin.Checked = true;
				}
				else if( sr.DBAskForLogin )
				{
					// Ask user for login information
					radioDBAskUserForLogin.Checked = true;
				}
				else
				{
					// Use WA
					radioDBWA.Checked = true;
				}
			}
			else
			{
				// This document server settings we've been using do not have the
				// DB info - put in some default info

				// SQL Server
				try
				{
					// Any failure while reading the repository's SQL data source leaves the server
					// box empty, and the user must then type it.
					LFSO83Lib.LFSQLDatabase lfsqldb = m_lfconn.Database.SQLDatabase;
					txtDBServer.Text = lfsqldb.DataSource;
				}
				catch( Exception )
				{
					txtDBServer.Text = "";
				}
			}

			// Brings enabled states in line with the radio choice and text boxes filled above,
			// before the change handlers begin doing so.
			DisableDBControls();
			btnDBPrepare.Click += new EventHandler(OnDBPrepareClick);
			txtDBServer.TextChanged += new EventHandler(txtDBServer_TextChanged);
			txtDBDatabase.TextChanged += new EventHandler(txtDBDatabase_TextChanged);
			txtDBUserName.TextChanged += new EventHandler(txtDBUserName_TextChanged);
			txtDBPassword1.TextChanged += new EventHandler(txtDBPassword1_TextChanged);
			txtDBPassword2.TextChanged += new EventHandler(txtDBPassword2_TextChanged);
			radioDBWA.Click += new EventHandler(radioDBWA_Click);
			radioDBAskUserForLogin.Click += new EventHandler(radioDBAskUserForLogin_Click);
			radioDBSaveLogin.Click += new EventHandler(radioDBSaveLogin_Click);

		}

		/// <summary>
		/// Checks in a fixed order and stops at the first failure: server, then database, then
		/// matching passwords. It switches to the Database tab and focuses the offending box.
		/// Passwords are compared only when the saved-account option is chosen.
		/// </summary>
		private bool VerifyRequiredFields()
		{
			if( txtDBServer.TextLength == 0 )
			{
				// Database server is empty
				//
				MessageBox.Show( TorroVo.GetString( "DBServerNotSet" ),
					TorroVo.GetString( "AppTitle" ),
					MessageBoxButtons.OK, MessageBoxIcon.Exclamation );
				tabControl1.SelectedTab = m_ctrlTabDatabase;
				txtDBServer.Focus();
				return false;
			}

			if( txtDBDatabase.TextLength == 0 )
			{
				// DB is empty
				//
				MessageBox.Show( TorroVo.GetString( "DBDatabaseNotSet" ),
					TorroVo.GetString( "AppTitle" ),
					MessageBoxButtons.OK, MessageBoxIcon.Exclamation );
				tabControl1.SelectedTab = m_ctrlTabDatabase;
				txtDBDatabase.Focus();
				return false;
			}
			
			if( txtDBPassword1.Text != txtDBPassword2.Text && radioDBSaveLogin.Checked )
			{
				// Passwords don't match
				//
				MessageBox.Show( TorroVo.GetString( "DBPasswordsDontMatch" ),
					TorroVo.GetString( "AppTitle" ),
					MessageBoxButtons.OK, MessageBoxIcon.Exclamation );
				tabControl1.SelectedTab = m_ctrlTabDatabase;
				txtDBPassword1.Focus();
				return false;
			}

			return true;
		}

		/// <summary>
		/// Credential boxes are editable only for the saved-account option. Prepare Database needs
		/// both a server and a database name.
		/// </summary>
		private void DisableDBControls()
		{
			if( radioDBSaveLogin.Checked )
			{
				txtDBUserName.Enabled = true;
				txtDBPassword1.Enabled = true;
				txtDBPassword2.Enabled = true;
			}
			else
			{
				txtDBUserName.Enabled = false;
				txtDBPassword1.Enabled = false;
				txtDBPassword2.Enabled = false;
			}

			if( txtDBServer.TextLength == 0 || txtDBDatabase.TextLength == 0 )
			{
				btnDBPrepare.Enabled = false;
			}
			else
			{
				btnDBPrepare.Enabled = true;
			}
		}

		/// <summary>
		/// OnClosing
		/// </summary>
		/// <param name="e"></param>
		protected override void OnClosing( System.ComponentModel.CancelEventArgs e )
		{
			// DialogResult is OK when the OK button closed the form. Cancelling the close keeps
			// the dialog open so the user can correct the field VerifyRequiredFields focused.
			if( this.DialogResult == System.Windows.Forms.DialogResult.OK )
			{
				if( VerifyRequiredFields() == false )
				{
					e.Cancel = true;
				}
				else
				{
					GatherDBSettings();
				}
			}
			base.OnClosing (e);
		}

		/// <summary>
		/// Opens FormFields on the row in the item's Tag, passing the shared connection and the
		/// same settings. On OK it refreshes the list row from the edited dataset row. Returns the
		/// dialog result, or Cancel when the Tag is not a CategoryRow.
		/// </summary>
		private DialogResult ShowCategoryProperties( System.Windows.Forms.ListViewItem lvi )
		{
            DialogResult dlgResult;
			DALVOTOSettings.LFSettings.CategoryRow cr = lvi.Tag as DALVOTOSettings.LFSettings.CategoryRow;

			if( cr != null )
			{
				// Get a FormFields dialog, to set this category's properties with
				//
				FormFields frmFields = new FormFields();
				frmFields.Connection = m_lfconn;
				frmFields.Row = cr;
				frmFields.Database = m_strDatabase;
				frmFields.UserName = m_strUserName;
				frmFields.Password = m_strPassword;
				frmFields.ServerName = m_strServerName;
				frmFields.UserSettings = m_UserSettings;
				frmFields.InitDialog();

				// FormFields edits the row in place, so a Cancel here does not undo changes it
				// already made to that row.
				dlgResult = frmFields.ShowDialog();

				if( dlgResult == System.Windows.Forms.DialogResult.OK )
				{
					// Update the list view item
					//
					// The default category keeps its localized label.
					if( !cr.IsDefault && cr.CategoryID != lvi.Text )
					{
						lvi.Text = cr.CategoryID;
					}

					// Sub-item 0 is the item's own text, so index 1 holds the name and index 2 the
					// template. An empty or null value blanks an existing cell rather than
					// removing it.
					if( !cr.IsCategoryNameNull() && cr.CategoryName.Length > 0 )
					{
						if( lvi.SubItems.Count > 1 )
						{
							lvi.SubItems[1].Text = cr.CategoryName;
						}
						else
						{
							lvi.SubItems.Add( cr.CategoryName );
						}
					}
					else if( lvi.SubItems.Count > 1 )
					{
						lvi.SubItems[1].Text = "";
					}

					if( !cr.IsTemplateNull() && cr.Template.Length > 0 )
					{
						if( lvi.SubItems.Count > 2 )
						{
							lvi.SubItems[2].Text = cr.Template;
						}
						else if( lvi.SubItems.Count == 2 )
						{
							lvi.SubItems.Add( cr.Template );
						}
						else if( lvi.SubItems.Count == 1 )
						{
							// With only the text present, an empty name cell is added first so the
							// template still lands at index 2.
							lvi.SubItems.Add( "" );
							lvi.SubItems.Add( cr.Template );
						}
					}
					else if( lvi.SubItems.Count > 2 )
					{
						lvi.SubItems[2].Text = "";
					}
				}
			}
			else
			{
				// This should never happen
				dlgResult = DialogResult.Cancel;
			}

			return dlgResult;
		}

		private void OnApplyButtonClick( object sender, EventArgs e )
		{
			if( VerifyRequiredFields() )
			{
				GatherDBSettings();
				// Raised only after validation passes and the dataset is updated, so subscribers
				// see the values currently on screen.
				ApplyChanges( m_UserSettings );
				// Cleared so a later Apply or OK re-encrypts the password only if the boxes are
				// edited again.
				m_bUpdatePassword = false;
			}
		}

		private void OnCategoryActivate(object sender, EventArgs e)
		{
			if( lstCategories.SelectedIndices.Count > 0 )
			{
				// Get the LFSettings.CategoryRow - we want to know if it's
				// the default (null) category
				//
				DALVOTOSettings.LFSettings.CategoryRow cr =
					lstCategories.SelectedItems[0].Tag as DALVOTOSettings.LFSettings.CategoryRow;
				if( cr != null )
				{
					// The default category can be edited but not removed; OnCategoriesKeyDown
					// relies on this button state to guard the Delete key too.
					if( !cr.IsDefault )
					{
						// Non-default categories can be removed
						btnRemove.Enabled = true;
					}
					else
					{
						btnRemove.Enabled = false;
					}
					btnFields.Enabled = true;
				}
				else
				{
					// This should never happen
					btnRemove.Enabled = true;
					btnFields.Enabled = true;
				}
			}
			else
			{
				btnRemove.Enabled = false;
				btnFields.Enabled = false;
			}
		}

		private void OnNewButtonClick(object sender, EventArgs e)
		{
			// Find unique category name
			// 
			DALVOTOSettings.LFSettings.SettingsRow sr = m_UserSettings.Settings[0];

			// Tracks the largest numeric suffix after the localized base name. For example, with
			// IDs "base 1", "base 3" and "base x", the suffixes " 1" and " 3" parse to 1 and 3,
			// and " x" fails and is skipped, so the new ID becomes "base 4".
			int nHighestIndexFound = 0;		// 0 = New Category, 1 = New Category 1, etc
			string catOrigName = TorroVo.GetString( "NewCategoryName" );
			foreach( DALVOTOSettings.LFSettings.CategoryRow cr in sr.GetCategoryRows() )
			{
				// IDs no longer than the base name, including the bare base name, are not counted.
				// If none match, the first new category gets suffix 1.
				if( cr.CategoryID.Length > catOrigName.Length &&
					catOrigName == cr.CategoryID.Substring( 0, catOrigName.Length ) )
				{
					// This category ID matches the original category name,
					// perhaps with a suffix
                    
					try
					{
						// A suffix that is not a whole number, or is too large for an int, is
						// ignored by the empty catch blocks below.
						int suffix = Convert.ToInt32( cr.CategoryID.Substring( catOrigName.Length ) );
 
						if( suffix > nHighestIndexFound )
						{
							nHighestIndexFound = suffix;
						}
					}
					catch( ArgumentException )
					{
					}
					catch( FormatException )
					{
					}
					catch( OverflowException )
					{
					}
				}
			}

			string newCatName = catOrigName + " " + ( nHighestIndexFound + 1 );

			// Create new category object in Settings dataset
			DALVOTOSettings.LFSettings.CategoryRow cr_new = TorroVo.CreateNewCategory( m_UserSettings, newCatName, false );

			// Add list view item
			ListViewItem lvi = new ListViewItem( cr_new.CategoryID );
			lvi.Tag = cr_new;

			// Show the properties - if user selected OK, insert it before the last
			// element (if it's the null card) or just add it to the end; if Cancel,
			// cancel the creation of the new category
			//
			if( ShowCategoryProperties( lvi ) == System.Windows.Forms.DialogResult.OK )
			{
				// A new category goes before a trailing default category so the default stays
				// last; otherwise it is appended.
				ListViewItem lviLast = lstCategories.Items.Count > 0 ?
					lstCategories.Items[lstCategories.Items.Count - 1] : null;
 
				DALVOTOSettings.LFSettings.CategoryRow crLast =
					lviLast != null ? lviLast.Tag as DALVOTOSettings.LFSettings.CategoryRow : null;

				if( crLast != null )
				{
					if( crLast.IsDefault )
					{
						lstCategories.Items.Insert( lstCategories.Items.Count - 1, lvi );
					}
					else
					{
						lstCategories.Items.Add( lvi );
					}
				}
				else
				{
					lstCategories.Items.Add( lvi );
				}
				lvi.Selected = true;
			}
			else
			{
				// No category was selected in the dialog
				//
				lvi.Tag = null;	 
				// Cancelling the properties dialog deletes the new row, so nothing is left in the
				// dataset and nothing is added to the list.
				cr_new.Delete();
			}
		}

		private void OnRemoveButtonClick( object sender, EventArgs e )
		{
			RemoveCategory();
		}

		private void RemoveCategory()
		{
			// Acts on the first selected item; the list allows only one selection. Nothing changes
			// unless the user confirms with Yes.
			if( lstCategories.SelectedItems.Count > 0 )
			{
				if( MessageBox.Show( TorroVo.GetString( "CategoryRemove" ),
					TorroVo.GetString( "AppTitle" ),
					MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation ) == System.Windows.Forms.DialogResult.Yes )
				{
					ListViewItem lvi = lstCategories.SelectedItems[0];
					DALVOTOSettings.LFSettings.CategoryRow cr =
						(DALVOTOSettings.LFSettings.CategoryRow) lvi.Tag;

					// The dataset row is removed first, then its list item, so the list and the
					// dataset stay matched.
					m_UserSettings.Category.RemoveCategoryRow( cr );
					lstCategories.Items.Remove( lvi );
				}
			}
		}

		private void OnFieldsButtonClick(object sender, System.EventArgs e)
		{
			if( lstCategories.SelectedItems.Count > 0 )
			{
				ShowCategoryProperties( lstCategories.SelectedItems[ 0 ] );
			}
		}

		private void OnCategoriesKeyDown( object sender, KeyEventArgs e )
		{
			// The Remove button is disabled for the default category, so the key spares it too.
			if( e.KeyCode == Keys.Delete && btnRemove.Enabled )
			{
				RemoveCategory();
			}

			if( e.KeyCode == Keys.Return && lstCategories.SelectedItems.Count > 0 )
			{
				ShowCategoryProperties( lstCategories.SelectedItems[ 0 ] );
			}
		}

		/// <summary>
		/// Runs on both focus gain and focus loss. While the list has focus, the form has no accept
		/// button, so Enter reaches OnCategoriesKeyDown and opens properties instead of closing the
		/// dialog with OK.
		/// </summary>
		private void OnCategoriesFocus( object sender, EventArgs e )
		{
			if( lstCategories.Focused == true )
			{
				AcceptButton = null;
			}
			else
			{
				AcceptButton = btnAccept;
			}
		}

		void OnHelp( object sender, System.EventArgs e )
		{
			// Chooses the help page for whichever tab is showing.
			if( tabControl1.SelectedTab == m_ctrlTabCategories )
			{
				TorroVo.ShowHelp( this, "/html/categoriestab.htm" );
			}
			else
			{
				TorroVo.ShowHelp( this, "/html/databaseinformationtab.htm" );
			}
		}

		/// <summary>
		/// OnDBPrepareClick
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		void OnDBPrepareClick( object sender, System.EventArgs e )
		{
			DatabasePreparer dbPrepare = new DatabasePreparer();
			// Both the ask-for-login and saved-account options set AskForLogin; the saved user
			// name and password are not passed to the preparer.
			if( true == radioDBWA.Checked )
			{
				dbPrepare.AskForLogin = false;
			}
			else
			{
				dbPrepare.AskForLogin = true;
			}

			// Uses the current box contents, not the values stored in the settings, so preparing
			// works before OK or Apply.
			dbPrepare.Server = txtDBServer.Text;
			dbPrepare.Database = txtDBDatabase.Text;

			try
			{
				this.Cursor = Cursors.WaitCursor;

				// A false result shows no message; only an exception produces the failure message.
				if( true == dbPrepare.PrepareDatabase() )
				{
					System.Windows.Forms.MessageBox.Show( TorroVo.GetString( "DBPrepareSuccess" ),
						TorroVo.GetString( "AppTitle" ),
						MessageBoxButtons.OK, MessageBoxIcon.Information );
				}

		
			}
			catch( Exception ex )
			{
				string errStr = TorroVo.GetString( "DBPrepareFailed" ) + ex.Message;
				MessageBox.Show( errStr,
					TorroVo.GetString( "AppTitle" ),
					MessageBoxButtons.OK, MessageBoxIcon.Error );
			}
			finally
			{
				// Restores the cursor whether preparation succeeds, returns false or throws.
				this.Cursor = Cursors.Default;
			}
		}

		/// <summary>
		/// txtDBServer_TextChanged
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void txtDBServer_TextChanged( object sender, System.EventArgs e )
		{
			DisableDBControls();
		}

		/// <summary>
		/// txtDBDatabase_TextChanged
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void txtDBDatabase_TextChanged( object sender, System.EventArgs e )
		{
			DisableDBControls();
		}

		/// <summary>
		/// GatherDBSettings
		/// </summary>
		private void GatherDBSettings()
		{
			// Copies the Database tab into the first Settings row. DBAskForLogin is true only for
			// the ask-for-login option. The user and password are kept only for the saved-account
			// option and set to null for the other two.
			m_UserSettings.Settings[0].DBServer = txtDBServer.Text;
			m_UserSettings.Settings[0].DBDatabase = txtDBDatabase.Text;
			if( true == radioDBAskUserForLogin.Checked )
			{
				m_UserSettings.Settings[0].DBAskForLogin = true;
			}
			else
			{
				m_UserSettings.Settings[0].DBAskForLogin = false;
			}
			if( true == radioDBSaveLogin.Checked )
			{
				m_UserSettings.Settings[0].DBUser = txtDBUserName.Text;
				// Without an edit since loading or the last Apply, the stored encrypted password
				// is left unchanged.
				if( m_bUpdatePassword == true )
				{
					m_UserSettings.Settings[0].DBPassword =
						ObneVio.SecureData.LFSecureData.Encrypt( txtDBPassword1.Text );
				}
			}
			else
			{
				m_UserSettings.Settings[0].SetDBUserNull();
				m_UserSettings.Settings[0].SetDBPasswordNull();
			}
		}

		/// <summary>
		/// txtDBUserName_TextChanged
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void txtDBUserName_TextChanged( object sender, System.EventArgs e )
		{
			DisableDBControls();
		}

		/// <summary>
		/// txtDBPassword1_TextChanged
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void txtDBPassword1_TextChanged( object sender, System.EventArgs e )
		{
			DisableDBControls();
			// Marks the password as edited even if the new text equals the old, so
			// GatherDBSettings will re-encrypt the box's text.
			m_bUpdatePassword = true;
		}

		/// <summary>
		/// txtDBPassword2_TextChanged
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void txtDBPassword2_TextChanged( object sender, System.EventArgs e )
		{
			DisableDBControls();
			m_bUpdatePassword = true;
		}

		/// <summary>
		/// radioDBWA_Click
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void radioDBWA_Click( object sender, System.EventArgs e )
		{
			DisableDBControls();
		}

		/// <summary>
		/// radioDBAskUserForLogin_Click
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void radioDBAskUserForLogin_Click( object sender, System.EventArgs e )
		{
			DisableDBControls();
		}

		/// <summary>
		/// radioDBSaveLogin_Click
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void radioDBSaveLogin_Click( object sender, System.EventArgs e )
		{
			DisableDBControls();
		}
	}
}
