/*
 * Shows and edits one category row of the user settings: its identifier, its description, its
 * document name and folder token strings, its volume, and the template whose fields are mapped to
 * values in a grid. The caller sets Connection, Row and UserSettings, then calls InitDialog, which
 * loads templates and volumes from the database, copies the row's current values into the controls
 * and wires the event handlers. When the dialog closes with OK, OnClosing checks the inputs in a
 * fixed order and writes each one into the row as it passes. It then calls SaveFieldSettings,
 * which turns the grid rows into TemplateFields child rows through SetFieldValue. A private
 * exception type ends the checks at the first failure and cancels the close.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data;
using LFSO83Lib; // Obnevio COM 8.3
using LFSOFolderBrowser83; // LFFolderBrowser class
using ObneVio.Controls; // TextButtonColumn class
using ObneVio.EvvaTra.DALVOTOSettings;


namespace ObneVio.EvvaTra.TorroVo
{
	/// <summary>
	/// Summary description for FormField.
	/// </summary>
	internal class FormFields : Form
	{
		private ILFConnection m_lfconn;
		/// <summary>
		/// Set only by the Connection setter; InitDialog, the folder browser and the template and
		/// volume lookups all read it.
		/// </summary>
		private ILFDatabase m_lfdb;
		private LFSettings m_UserSettings;
		private LFSettings.CategoryRow m_CatRow;
		/// <summary>
		/// Stops btnFolderBrowser_Click from opening a second browser while one is already showing.
		/// </summary>
		private bool m_bInBrowse;
		private string m_strDatabase;
		private string m_strUserName;
		private string m_strPassword;
		private string m_strServerName;
		private System.Windows.Forms.DataGridTableStyle dgtsLFFields;
		private ObneVio.Controls.DataGridTextButtonColumn dgtbcDALVOTOFields;
		private System.Windows.Forms.DataGridTextBoxColumn dgtbcLFFields;
		private System.Windows.Forms.Button btnAccept;
		private System.Windows.Forms.Button btnCancel;
		private System.Windows.Forms.TextBox txtCatDesc;
		private System.Windows.Forms.Label lblCatDesc;
		private System.Windows.Forms.TextBox txtCatID;
		private System.Windows.Forms.Label lblCatID;
		private System.Windows.Forms.TabControl tabCategory;
		private System.Windows.Forms.TabPage tabCategoryInfo;
		private System.Windows.Forms.TabPage tabFields;
		private System.Windows.Forms.Button btnHelp;
		private System.Windows.Forms.Label lblVolume;
		private System.Windows.Forms.ComboBox cmbVolume;
		private System.Windows.Forms.Button btnFolderBrowser;
		private System.Windows.Forms.Label lblFolder;
		private System.Windows.Forms.TextBox txtFolder;
		private LFFolderBrowserCtrl ctrlBrowser;
		private System.Windows.Forms.GroupBox grpCategory;
		private System.Windows.Forms.GroupBox grpDocument;
		private System.Windows.Forms.Label lblDocumentName;
		private System.Windows.Forms.TextBox txtDocumentName;
		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.Button btnNameToken;
		private System.Windows.Forms.Button btnFolderToken;
		private System.Windows.Forms.Label lblLFFields;
		private System.Windows.Forms.DataGrid dgLFFields;
		private System.Windows.Forms.Label lblTemplate;
		private System.Windows.Forms.Label lblDocumentNotes;
		private System.Windows.Forms.ComboBox cmbTemplate;
		/// <summary>
		/// The grid styles are built after InitializeComponent because they read dgLFFields.Width,
		/// which exists only once the grid is created.
		/// </summary>
		public FormFields()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			m_bInBrowse = false;
 
			// Initialize miscellaneous element(s)
			this.dgtsLFFields = new System.Windows.Forms.DataGridTableStyle();
			this.dgtbcDALVOTOFields = new ObneVio.Controls.DataGridTextButtonColumn();
			this.dgtbcLFFields = new System.Windows.Forms.DataGridTextBoxColumn();

			// Initialize dhtsLFFields (DataGridTableStyle)

			this.dgtsLFFields.MappingName = "LFFields";
			this.dgtsLFFields.RowHeadersVisible = false;
			this.dgtsLFFields.AllowSorting = false;

			// Initialize dgtbcLFFields (DataGridTextBoxColumn)
			this.dgtbcLFFields.MappingName = "LFField";
			this.dgtbcLFFields.HeaderText = TorroVo.GetString("LFFieldColumn");
			// Each column takes half the grid less 12 pixels, so with the 408-pixel grid each
			// column is 192 wide.
			this.dgtbcLFFields.Width = (this.dgLFFields.Width/2)-12;
			this.dgtbcLFFields.ReadOnly = true;
			this.dgtsLFFields.GridColumnStyles.Add(this.dgtbcLFFields);

			// Initialize dgtbcDALVOTOFields (DataGridTextButtonColumn)
			this.dgtbcDALVOTOFields.MappingName = "DALVOTOField";
			this.dgtbcDALVOTOFields.HeaderText = TorroVo.GetString("DALVOTOFieldColumn");
			this.dgtbcDALVOTOFields.Width = (this.dgLFFields.Width/2)-12;
			// The button in each value cell opens the token builder through FieldButtonClicked.
			this.dgtbcDALVOTOFields.ButtonClicked += new DataGridTextButtonClickHandler(this.FieldButtonClicked);
			this.dgtsLFFields.GridColumnStyles.Add(this.dgtbcDALVOTOFields);
 
			// This style takes effect only because FillInFields names its table "LFFields" and its
			// columns "LFField" and "DALVOTOField", matching the mapping names above.
			this.dgLFFields.TableStyles.Add(this.dgtsLFFields);
		}

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		/// <summary>
		/// Builds and lays out the controls. Accept and Cancel carry DialogResult values, so
		/// OnClosing can tell which one closed the form; the other event handlers are attached in
		/// InitDialog, not here.
		/// </summary>
		private void InitializeComponent()
		{
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(FormFields));
			this.btnAccept = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.txtCatID = new System.Windows.Forms.TextBox();
			this.lblCatID = new System.Windows.Forms.Label();
			this.txtCatDesc = new System.Windows.Forms.TextBox();
			this.lblCatDesc = new System.Windows.Forms.Label();
			this.tabCategory = new System.Windows.Forms.TabControl();
			this.tabCategoryInfo = new System.Windows.Forms.TabPage();
			this.grpDocument = new System.Windows.Forms.GroupBox();
			this.btnFolderToken = new System.Windows.Forms.Button();
			this.txtDocumentName = new System.Windows.Forms.TextBox();
			this.lblDocumentName = new System.Windows.Forms.Label();
			this.txtFolder = new System.Windows.Forms.TextBox();
			this.lblFolder = new System.Windows.Forms.Label();
			this.btnFolderBrowser = new System.Windows.Forms.Button();
			this.cmbVolume = new System.Windows.Forms.ComboBox();
			this.lblVolume = new System.Windows.Forms.Label();
			this.btnNameToken = new System.Windows.Forms.Button();
			this.grpCategory = new System.Windows.Forms.GroupBox();
			this.tabFields = new System.Windows.Forms.TabPage();
			this.cmbTemplate = new System.Windows.Forms.ComboBox();
			this.lblTemplate = new System.Windows.Forms.Label();
			this.dgLFFields = new System.Windows.Forms.DataGrid();
			this.lblLFFields = new System.Windows.Forms.Label();
			this.btnHelp = new System.Windows.Forms.Button();
			this.ctrlBrowser = new LFSOFolderBrowser83.LFFolderBrowserCtrl();
			this.lblDocumentNotes = new System.Windows.Forms.Label();
			this.tabCategory.SuspendLayout();
			this.tabCategoryInfo.SuspendLayout();
			this.grpDocument.SuspendLayout();
			this.grpCategory.SuspendLayout();
			this.tabFields.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.dgLFFields)).BeginInit();
			this.SuspendLayout();
			// 
			// btnAccept
			// 
			this.btnAccept.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnAccept.Location = new System.Drawing.Point(184, 400);
			this.btnAccept.Name = "btnAccept";
			this.btnAccept.Size = new System.Drawing.Size(80, 24);
			this.btnAccept.TabIndex = 6;
			this.btnAccept.Text = "OK";
			// 
			// btnCancel
			// 
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.Location = new System.Drawing.Point(272, 400);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(80, 24);
			this.btnCancel.TabIndex = 7;
			this.btnCancel.Text = "Cancel";
			// 
			// txtCatID
			// 
			this.txtCatID.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper;
			this.txtCatID.Location = new System.Drawing.Point(8, 40);
			this.txtCatID.Name = "txtCatID";
			this.txtCatID.Size = new System.Drawing.Size(208, 20);
			this.txtCatID.TabIndex = 1;
			this.txtCatID.Text = "";
			// 
			// lblCatID
			// 
			this.lblCatID.Location = new System.Drawing.Point(8, 24);
			this.lblCatID.Name = "lblCatID";
			this.lblCatID.Size = new System.Drawing.Size(288, 16);
			this.lblCatID.TabIndex = 14;
			this.lblCatID.Text = "DALVOTO category identifier:";
			// 
			// txtCatDesc
			// 
			this.txtCatDesc.Location = new System.Drawing.Point(8, 88);
			this.txtCatDesc.Name = "txtCatDesc";
			this.txtCatDesc.Size = new System.Drawing.Size(208, 20);
			this.txtCatDesc.TabIndex = 2;
			this.txtCatDesc.Text = "";
			// 
			// lblCatDesc
			// 
			this.lblCatDesc.Location = new System.Drawing.Point(8, 72);
			this.lblCatDesc.Name = "lblCatDesc";
			this.lblCatDesc.Size = new System.Drawing.Size(304, 16);
			this.lblCatDesc.TabIndex = 16;
			this.lblCatDesc.Text = "Category description (optional):";
			// 
			// tabCategory
			// 
			this.tabCategory.Controls.Add(this.tabCategoryInfo);
			this.tabCategory.Controls.Add(this.tabFields);
			this.tabCategory.Location = new System.Drawing.Point(8, 8);
			this.tabCategory.Name = "tabCategory";
			this.tabCategory.SelectedIndex = 0;
			this.tabCategory.Size = new System.Drawing.Size(432, 384);
			this.tabCategory.TabIndex = 1;
			// 
			// tabCategoryInfo
			// 
			this.tabCategoryInfo.Controls.Add(this.grpDocument);
			this.tabCategoryInfo.Controls.Add(this.grpCategory);
			this.tabCategoryInfo.Location = new System.Drawing.Point(4, 22);
			this.tabCategoryInfo.Name = "tabCategoryInfo";
			this.tabCategoryInfo.Size = new System.Drawing.Size(424, 358);
			this.tabCategoryInfo.TabIndex = 0;
			this.tabCategoryInfo.Text = "General";
			// 
			// grpDocument
			// 
			this.grpDocument.Controls.Add(this.lblDocumentNotes);
			this.grpDocument.Controls.Add(this.btnFolderToken);
			this.grpDocument.Controls.Add(this.txtDocumentName);
			this.grpDocument.Controls.Add(this.lblDocumentName);
			this.grpDocument.Controls.Add(this.txtFolder);
			this.grpDocument.Controls.Add(this.lblFolder);
			this.grpDocument.Controls.Add(this.btnFolderBrowser);
			this.grpDocument.Controls.Add(this.cmbVolume);
			this.grpDocument.Controls.Add(this.lblVolume);
			this.grpDocument.Controls.Add(this.btnNameToken);
			this.grpDocument.Location = new System.Drawing.Point(8, 136);
			this.grpDocument.Name = "grpDocument";
			this.grpDocument.Size = new System.Drawing.Size(408, 216);
			this.grpDocument.TabIndex = 26;
			this.grpDocument.TabStop = false;
			this.grpDocument.Text = "Document attributes";
			// 
			// btnFolderToken
			// 
			this.btnFolderToken.Location = new System.Drawing.Point(320, 128);
			this.btnFolderToken.Name = "btnFolderToken";
			this.btnFolderToken.Size = new System.Drawing.Size(80, 24);
			this.btnFolderToken.TabIndex = 8;
			this.btnFolderToken.Text = "Tokens...";
			// 
			// txtDocumentName
			// 
			this.txtDocumentName.Location = new System.Drawing.Point(8, 80);
			this.txtDocumentName.Name = "txtDocumentName";
			this.txtDocumentName.Size = new System.Drawing.Size(216, 20);
			this.txtDocumentName.TabIndex = 3;
			this.txtDocumentName.Text = "";
			// 
			// lblDocumentName
			// 
			this.lblDocumentName.Location = new System.Drawing.Point(8, 64);
			this.lblDocumentName.Name = "lblDocumentName";
			this.lblDocumentName.Size = new System.Drawing.Size(280, 16);
			this.lblDocumentName.TabIndex = 25;
			this.lblDocumentName.Text = "Name:";
			// 
			// txtFolder
			// 
			this.txtFolder.Location = new System.Drawing.Point(8, 128);
			this.txtFolder.Name = "txtFolder";
			this.txtFolder.Size = new System.Drawing.Size(216, 20);
			this.txtFolder.TabIndex = 6;
			this.txtFolder.Text = "";
			// 
			// lblFolder
			// 
			this.lblFolder.Location = new System.Drawing.Point(8, 112);
			this.lblFolder.Name = "lblFolder";
			this.lblFolder.Size = new System.Drawing.Size(280, 16);
			this.lblFolder.TabIndex = 20;
			this.lblFolder.Text = "Folder:";
			// 
			// btnFolderBrowser
			// 
			this.btnFolderBrowser.Location = new System.Drawing.Point(232, 128);
			this.btnFolderBrowser.Name = "btnFolderBrowser";
			this.btnFolderBrowser.Size = new System.Drawing.Size(80, 24);
			this.btnFolderBrowser.TabIndex = 7;
			this.btnFolderBrowser.Text = "Browse...";
			// 
			// cmbVolume
			// 
			this.cmbVolume.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cmbVolume.Location = new System.Drawing.Point(8, 176);
			this.cmbVolume.Name = "cmbVolume";
			this.cmbVolume.Size = new System.Drawing.Size(216, 21);
			this.cmbVolume.TabIndex = 9;
			// 
			// lblVolume
			// 
			this.lblVolume.Location = new System.Drawing.Point(8, 160);
			this.lblVolume.Name = "lblVolume";
			this.lblVolume.Size = new System.Drawing.Size(248, 16);
			this.lblVolume.TabIndex = 21;
			this.lblVolume.Text = "Volume:";
			// 
			// btnNameToken
			// 
			this.btnNameToken.Location = new System.Drawing.Point(232, 80);
			this.btnNameToken.Name = "btnNameToken";
			this.btnNameToken.Size = new System.Drawing.Size(80, 24);
			this.btnNameToken.TabIndex = 4;
			this.btnNameToken.Text = "Tokens...";
			// 
			// grpCategory
			// 
			this.grpCategory.Controls.Add(this.lblCatDesc);
			this.grpCategory.Controls.Add(this.txtCatDesc);
			this.grpCategory.Controls.Add(this.lblCatID);
			this.grpCategory.Controls.Add(this.txtCatID);
			this.grpCategory.Location = new System.Drawing.Point(8, 8);
			this.grpCategory.Name = "grpCategory";
			this.grpCategory.Size = new System.Drawing.Size(408, 120);
			this.grpCategory.TabIndex = 25;
			this.grpCategory.TabStop = false;
			this.grpCategory.Text = "Category identification";
			// 
			// tabFields
			// 
			this.tabFields.Controls.Add(this.cmbTemplate);
			this.tabFields.Controls.Add(this.lblTemplate);
			this.tabFields.Controls.Add(this.dgLFFields);
			this.tabFields.Controls.Add(this.lblLFFields);
			this.tabFields.Location = new System.Drawing.Point(4, 22);
			this.tabFields.Name = "tabFields";
			this.tabFields.Size = new System.Drawing.Size(424, 358);
			this.tabFields.TabIndex = 1;
			this.tabFields.Text = "Fields";
			// 
			// cmbTemplate
			// 
			this.cmbTemplate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cmbTemplate.Location = new System.Drawing.Point(8, 24);
			this.cmbTemplate.Name = "cmbTemplate";
			this.cmbTemplate.Size = new System.Drawing.Size(248, 21);
			this.cmbTemplate.TabIndex = 1;
			// 
			// lblTemplate
			// 
			this.lblTemplate.Location = new System.Drawing.Point(8, 8);
			this.lblTemplate.Name = "lblTemplate";
			this.lblTemplate.Size = new System.Drawing.Size(368, 16);
			this.lblTemplate.TabIndex = 12;
			this.lblTemplate.Text = "Documents will be assigned to this Obnevio template:";
			// 
			// dgLFFields
			// 
			this.dgLFFields.AllowSorting = false;
			this.dgLFFields.CaptionVisible = false;
			this.dgLFFields.DataMember = "";
			this.dgLFFields.HeaderForeColor = System.Drawing.SystemColors.ControlText;
			this.dgLFFields.Location = new System.Drawing.Point(8, 80);
			this.dgLFFields.Name = "dgLFFields";
			this.dgLFFields.ParentRowsVisible = false;
			this.dgLFFields.PreferredColumnWidth = 160;
			this.dgLFFields.RowHeadersVisible = false;
			this.dgLFFields.Size = new System.Drawing.Size(408, 264);
			this.dgLFFields.TabIndex = 2;
			// 
			// lblLFFields
			// 
			this.lblLFFields.Location = new System.Drawing.Point(8, 56);
			this.lblLFFields.Name = "lblLFFields";
			this.lblLFFields.Size = new System.Drawing.Size(376, 16);
			this.lblLFFields.TabIndex = 10;
			this.lblLFFields.Text = "Obnevio fields will be assigned these values:";
			// 
			// btnHelp
			// 
			this.btnHelp.Location = new System.Drawing.Point(360, 400);
			this.btnHelp.Name = "btnHelp";
			this.btnHelp.Size = new System.Drawing.Size(80, 24);
			this.btnHelp.TabIndex = 18;
			this.btnHelp.Text = "Help";
			// 
			// ctrlBrowser
			// 
			this.ctrlBrowser.Enabled = true;
			this.ctrlBrowser.Location = new System.Drawing.Point(-40, 384);
			this.ctrlBrowser.Name = "ctrlBrowser";
			this.ctrlBrowser.Size = new System.Drawing.Size(320, 240);
			this.ctrlBrowser.TabIndex = 19;
			// 
			// lblDocumentNotes
			// 
			this.lblDocumentNotes.Location = new System.Drawing.Point(8, 24);
			this.lblDocumentNotes.Name = "lblDocumentNotes";
			this.lblDocumentNotes.Size = new System.Drawing.Size(384, 32);
			this.lblDocumentNotes.TabIndex = 26;
			this.lblDocumentNotes.Text = "Documents belonging to this category will be assigned the following attributes.";
			// 
			// FormFields
			// 
			this.AcceptButton = this.btnAccept;
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.CancelButton = this.btnCancel;
			this.ClientSize = new System.Drawing.Size(450, 432);
			this.Controls.Add(this.btnHelp);
			this.Controls.Add(this.tabCategory);
			this.Controls.Add(this.btnCancel);
			this.Controls.Add(this.btnAccept);
			this.Controls.Add(this.ctrlBrowser);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "FormFields";
			this.ShowInTaskbar = false;
			this.Text = "Category Properties";
			this.tabCategory.ResumeLayout(false);
			this.tabCategoryInfo.ResumeLayout(false);
			this.grpDocument.ResumeLayout(false);
			this.grpCategory.ResumeLayout(false);
			this.tabFields.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.dgLFFields)).EndInit();
			this.ResumeLayout(false);

		}

		public ILFConnection Connection
		{
			get {return m_lfconn;}
			set {
				m_lfconn = value;
				// Caches the connection's Database for later lookups, so a null value throws here
				// rather than later.
				m_lfdb = value.Database;
			}
		}

		/// <summary>
		/// The category row being edited; an accepted close writes its values straight into this
		/// row.
		/// </summary>
		public LFSettings.CategoryRow Row
		{
			get{return m_CatRow;}
			set{m_CatRow = value;}
		}

		public string Database
		{
			get{return m_strDatabase;}
			set{m_strDatabase = value;}
		}

		public string UserName
		{
			get{return m_strUserName;}
			set{m_strUserName = value;}
		}

		public string Password
		{
			set{m_strPassword = value;}
		}

		public string ServerName
		{
			get{return m_strServerName;}
			set{m_strServerName = value;}
		}

		/// <summary>
		/// Needed by SetFieldValue, which creates new TemplateFieldsRow entries in this settings
		/// set.
		/// </summary>
		public LFSettings UserSettings
		{
			get{return m_UserSettings;}
			set{m_UserSettings = value;}
		}

		/// <summary>
		/// Needs Connection and Row to be set first, and should be called once only, because each
		/// call appends the templates and volumes again and attaches every handler a second time.
		/// </summary>
		public void InitDialog()
		{
			// General page
			ILFCollection templates = m_lfdb.GetAllTemplates();
			foreach (ILFTemplate t in templates)
				this.cmbTemplate.Items.Add(t.Name);

			// The default category keeps its identifier as stored: the box is locked and
			// upper-casing is turned off so the text is shown unchanged.
			if (m_CatRow.IsDefault)
			{
				this.txtCatID.Enabled = false;
				this.txtCatID.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal;
			}
			this.txtCatID.Text = m_CatRow.CategoryID;
			if (!m_CatRow.IsCategoryNameNull())
				this.txtCatDesc.Text = m_CatRow.CategoryName;
			if (!m_CatRow.IsTemplateNull()  && m_CatRow.Template.Length > 0)
			{
				this.cmbTemplate.Text = m_CatRow.Template;
				// Passing true lets the grid show the assignments already saved for this template.
				FillInFields(m_CatRow.Template, true);
			}
			else
				this.cmbTemplate.SelectedIndex = -1;
			if (!m_CatRow.IsFolderNull() && m_CatRow.Folder.Length > 0)
				this.txtFolder.Text = m_CatRow.Folder;
			// Volumes are loaded before cmbVolume.Text is set, because a DropDownList combo can
			// only select text that matches an item already in its list.
			LoadVolumes();
			if (!m_CatRow.IsVolumeNull() && m_CatRow.Volume.Length > 0)
				this.cmbVolume.Text = m_CatRow.Volume;
			else
				this.cmbVolume.SelectedIndex = -1;
			if (!m_CatRow.IsDocumentNameNull() && m_CatRow.DocumentName.Length > 0)
				this.txtDocumentName.Text = m_CatRow.DocumentName;
			else
				this.txtDocumentName.Text = TorroVo.DEFAULT_NAME;

			// Intialize miscellaneous event handlers
			this.cmbTemplate.SelectionChangeCommitted += new EventHandler(this.OnTemplateChange);
			// Handlers are attached only after the controls are filled, so loading txtCatID.Text
			// here does not run OnCatIDChange.
			this.txtCatID.TextChanged += new EventHandler(this.OnCatIDChange);
			this.btnHelp.Click += new EventHandler(this.OnHelp);
			this.btnFolderBrowser.Click += new EventHandler(this.btnFolderBrowser_Click);
			this.btnNameToken.Click += new EventHandler(this.btnNameToken_Click);
			this.btnFolderToken.Click += new EventHandler(this.btnFolderToken_Click);
		}

		/// <summary>
		/// Scans the other categories under the same SettingsRow, skipping this row by reference.
		/// The comparison is exact and case-sensitive. On a match it shows a warning, moves focus
		/// to the identifier box and returns false.
		/// </summary>
		private bool CheckForDuplicateCatID(string strCatID)
		{
			LFSettings.SettingsRow s = m_CatRow.SettingsRow;
			foreach (LFSettings.CategoryRow c in s.GetCategoryRows())
			{
				if (!Object.ReferenceEquals(c, m_CatRow) && c.CategoryID == strCatID)
				{
					MessageBox.Show(
						TorroVo.GetString("CategoryIDDuplicate"),
						TorroVo.GetString("AppTitle"),
						MessageBoxButtons.OK,
						MessageBoxIcon.Exclamation);
					txtCatID.Focus();
					return false;
				}
			}
			return true;
		}

		private void SetNewField(System.Windows.Forms.ListViewItem lvi, string strNewValue)
		{
			if (lvi.SubItems.Count > 1 && strNewValue != lvi.SubItems[1].Text)
				lvi.SubItems[1].Text = strNewValue;
			else
				lvi.SubItems.Add(strNewValue);
		}

		/// <summary>
		/// Template fields are read with a 1-based index: a Count of 3 reads t[1] to t[3] into
		/// fld[0] to fld[2]. Returns null when the template has no fields, and callers test for
		/// that.
		/// </summary>
		private string[] GetTemplateFields(string szIndexCard)
		{	// Returns available fields in specified index card as a string array
			string[] fld = null;
			int n;
			// Get template or form details
			ILFTemplate t = m_lfdb.GetTemplateByName(szIndexCard);
			n = t.Count;
			if (n != 0)
			{
				fld = new string[n];
				for (int i=0; i < fld.Length; i++)
					fld[i] = ((ILFTemplateField)t[i+1]).Name;
			}
			return fld;
		}

		/// <summary>
		/// Used only inside OnClosing to leave the checks at the first failure; the catch there
		/// turns it into a cancelled close.
		/// </summary>
		private class CancelEventException : ApplicationException
		{
			public CancelEventException() : base() {}
		}

		/// <summary>
		/// Runs its checks only for OK. Values are written into m_CatRow as each check passes, so a
		/// later failure cancels the close with the earlier values already stored in the row.
		/// </summary>
		protected override void OnClosing(CancelEventArgs e)
		{
			try
			{
				if (this.DialogResult == System.Windows.Forms.DialogResult.OK)
				{
					// Check category ID. No duplicates please!
					if (this.txtCatID.Text.Length == 0)
					{
						MessageBox.Show(
							TorroVo.GetString("CategoryIDNotSet"),
							TorroVo.GetString("AppTitle"),
							MessageBoxButtons.OK,
							MessageBoxIcon.Exclamation);
						this.txtCatID.Focus();
						throw new CancelEventException();
					}
					// The duplicate test runs only after the empty test, so an empty identifier
					// shows just the "not set" message.
					if (!CheckForDuplicateCatID(this.txtCatID.Text))
						throw new CancelEventException();
					m_CatRow.CategoryID = this.txtCatID.Text;

					// Category description
					if (txtCatDesc.Text.Length == 0)
						m_CatRow.SetCategoryNameNull();
					else
						m_CatRow.CategoryName = this.txtCatDesc.Text;
				
					// Document name
					if (txtDocumentName.TextLength == 0)
					{
						MessageBox.Show(
							TorroVo.GetString("DocumentNameNotSet"),
							TorroVo.GetString("AppTitle"),
							MessageBoxButtons.OK,
							MessageBoxIcon.Exclamation);
						txtDocumentName.Focus();
						throw new CancelEventException();
					}

					// Volume
					if (cmbVolume.Text.Length == 0)
					{
						MessageBox.Show(
							TorroVo.GetString("VolumeNotSet"),
							TorroVo.GetString("AppTitle"),
							MessageBoxButtons.OK,
							MessageBoxIcon.Exclamation);
						cmbVolume.Focus();
						throw new CancelEventException();
					}
					m_CatRow.Volume = cmbVolume.Text;

					// Folder
					if (txtFolder.TextLength == 0)
					{
						MessageBox.Show(
							TorroVo.GetString("FolderNotSet"),
							TorroVo.GetString("AppTitle"),
							MessageBoxButtons.OK,
							MessageBoxIcon.Exclamation);
						txtFolder.Focus();
						throw new CancelEventException();
					}
					m_CatRow.Folder = txtFolder.Text;
				
					// Update general settings
					if (txtDocumentName.TextLength > 0)
						m_CatRow.DocumentName = txtDocumentName.Text;
					else
						m_CatRow.DocumentName = TorroVo.DEFAULT_NAME;
				
					// Check index card selection, since we are now committed
					if (cmbTemplate.Text.Length == 0)
					{
						MessageBox.Show(
							TorroVo.GetString("TemplateNotSet"),
							TorroVo.GetString("AppTitle"),
							MessageBoxButtons.OK,
							MessageBoxIcon.Exclamation);
						// Switches to the Fields tab so the template combo is visible before it
						// receives focus.
						tabCategory.SelectedTab = tabFields;
						cmbTemplate.Focus();
						throw new CancelEventException();
					}
					// Field assignments are saved last, after a template name has been confirmed.
					SaveFieldSettings();
				}
			}
			catch (CancelEventException)
			{
				// Keeps the dialog open; base.OnClosing still runs, so Closing subscribers see the
				// cancelled flag.
				e.Cancel = true;
			}
			base.OnClosing(e);
		}

		private void OnTemplateChange(object sender, EventArgs e)
		{
			// Passes false, so the grid starts with empty values even when the user picks the
			// template the row already uses.
			FillInFields(cmbTemplate.Text, false);
		}

		private void OnCatIDChange(object sender, EventArgs e)
		{
			// OK stays disabled while the identifier is empty.
			btnAccept.Enabled = (this.txtCatID.Text.Length > 0) ? true : false;
		}

		private void OnHelp(object sender, EventArgs e)
		{
			// Tab index 0 is General and index 1 is Fields; each opens its own help page.
			if (tabCategory.SelectedIndex == 0)
				TorroVo.ShowHelp(this, "/html/generaltab.htm");
			else if (tabCategory.SelectedIndex == 1)
				TorroVo.ShowHelp(this, "/html/fieldstab.htm");
		}

		private void LoadVolumes()
		{	// Add all volumes to the volume list
			ILFCollection vol;
			vol = m_lfdb.GetAllVolumes();
			foreach (ILFVolume v in vol)
				cmbVolume.Items.Add(v.Name);
		}
		#region Folder Browser Event Handlers

		/// <summary>
		/// The finally block restores the cursor and clears the flag even if the browser throws. A
		/// null or empty result leaves the folder text unchanged.
		/// </summary>
		private void btnFolderBrowser_Click(object sender, System.EventArgs e)
		{	// Turn on browse mode
			if (!m_bInBrowse)
			{
				try
				{
					m_bInBrowse = true;
					Cursor = Cursors.WaitCursor;
					ctrlBrowser.DatabaseObject = m_lfdb;
					ctrlBrowser.InitialPath = this.txtFolder.Text;
					string folder = ctrlBrowser.DisplayFolderBrowser();
					if (folder != null && folder.Length > 0)
						txtFolder.Text = folder;
				}
				finally
				{
					Cursor = Cursors.Default;
					m_bInBrowse = false;
				}
			}	
		}
		#endregion

		/// <summary>
		/// Opens the token builder in name mode on the current text and copies its result back only
		/// when the user presses OK; the builder is disposed either way.
		/// </summary>
		private void btnNameToken_Click(object sender, System.EventArgs e)
		{
			FormNameBuilder nbdlg = new FormNameBuilder();
			nbdlg.IsFolder = false;
			nbdlg.TokenString = this.txtDocumentName.Text;
			nbdlg.InitDialog();
			if (nbdlg.ShowDialog() == DialogResult.OK)
				this.txtDocumentName.Text = nbdlg.TokenString;
			nbdlg.Dispose();
		}

		/// <summary>
		/// Same as the name builder, but with IsFolder set to true for the folder path.
		/// </summary>
		private void btnFolderToken_Click(object sender, System.EventArgs e)
		{
			FormNameBuilder nbdlg = new FormNameBuilder();
			nbdlg.IsFolder = true;
			nbdlg.TokenString = this.txtFolder.Text;
			nbdlg.InitDialog();
			if (nbdlg.ShowDialog() == DialogResult.OK)
				this.txtFolder.Text = nbdlg.TokenString;
			nbdlg.Dispose();
		}

		/// <summary>
		/// Builds a new table on every call, so earlier edits in the grid are thrown away. Saved
		/// values are looked up only when bLookupAssignments is true and strTemplate equals the
		/// row's stored Template; a field with no saved match gets "". An empty template name
		/// leaves a table with columns and no rows.
		/// </summary>
		private void FillInFields(string strTemplate, bool bLookupAssignments)
		{
			DataTable dt = new DataTable("LFFields");
			DataColumn colLF = new DataColumn("LFField", System.Type.GetType("System.String"));
			colLF.Caption = TorroVo.GetString("LFFieldColumn");
			colLF.ReadOnly = true;
			colLF.AllowDBNull = false;
			DataColumn colDALVOTO = new DataColumn("DALVOTOField", System.Type.GetType("System.String"));
			colDALVOTO.Caption = TorroVo.GetString("DALVOTOFieldColumn");
			colDALVOTO.AllowDBNull = false;
			dt.Columns.Add(colLF);
			dt.Columns.Add(colDALVOTO);
			if (strTemplate.Length > 0)
			{
				// Fill in template fields
				string[] fields = GetTemplateFields(strTemplate);
				bool bDoAssignment = (bLookupAssignments &&
					strTemplate == m_CatRow.Template);
				if (fields != null)
				{
					foreach (string lffield in fields)
					{
						DataRow dr = dt.NewRow();
						dr[0] = lffield;
						dr[1] = "";
						if (bDoAssignment)
						{
							foreach (LFSettings.TemplateFieldsRow r in m_CatRow.GetTemplateFieldsRows())
							{
								if (lffield == r.LFField)
								{
									dr[1] = r.DALVOTOField;
									break;
								}
							}
						}
						dt.Rows.Add(dr);
					}
				}
			}
			// The view allows no adding or deleting, so the grid rows always stay the template's
			// field list and only the values can change.
			DataView dv = new DataView(dt);
			dv.AllowDelete = false;
			dv.AllowEdit = true;
			dv.AllowNew = false;
			dgLFFields.DataSource = dv;
		}

		/// <summary>
		/// Finds the first saved assignment for strField. A null or empty value deletes it, and any
		/// other value overwrites it. When there is no saved assignment, only a non-empty value
		/// creates a new row, parented to m_CatRow.
		/// </summary>
		private void SetFieldValue(string strField, string strValue)
		{
			bool bFoundAssignment = false;					
			foreach (LFSettings.TemplateFieldsRow r in m_CatRow.GetTemplateFieldsRows())
			{
				if (r.LFField == strField)
				{
					if (strValue == null || strValue.Length == 0)
						r.Delete();
					else
						r.DALVOTOField = strValue;
					bFoundAssignment = true;
					break;
				}
			}
			if (!bFoundAssignment && (strValue != null && strValue.Length > 0))
			{
				// New field assignment
				LFSettings.TemplateFieldsRow nfr = m_UserSettings.TemplateFields.NewTemplateFieldsRow();
				nfr.LFField = strField;
				nfr.DALVOTOField = strValue;
				nfr.SetParentRow(m_CatRow);
				m_UserSettings.TemplateFields.AddTemplateFieldsRow(nfr);
			}
		}

		/// <summary>
		/// The column raises this with ref arguments. When e.Accept is already set the cell was
		/// accepted elsewhere and nothing happens; otherwise the builder opens on the cell's text,
		/// and OK writes the result back and sets Accept.
		/// </summary>
		private void
		FieldButtonClicked(object sender, ref DataGridTextBoxClickEventArgs e)
		{
			// If accept event is set, then field builder was accepted outside
			// the cell. If accept event is not set, but request to accept field
			// builder was cancelled, then we show the field builder anyways.
			if (!e.Accept)
			{
				FormNameBuilder fb;
				fb = new FormNameBuilder();
				fb.IsFolder = false;
				string sv = e.CellValue as string;
				if (sv != null)
					fb.TokenString = sv;
				fb.InitDialog();
				if (fb.ShowDialog() == DialogResult.OK)
				{
					// User hit OK. Accept the response.
					e.CellValue = fb.TokenString;
					e.Accept = true;
				}
				fb.Dispose();
			}
		}

		/// <summary>
		/// When the selected template differs from the stored one, the old template's assignments
		/// are deleted first, then the name is stored. For example, changing from A to B drops A's
		/// rows, sets Template to B, and then adds B's non-empty grid values.
		/// </summary>
		private void SaveFieldSettings()
		{		
			// Check for delected template
			if (!m_CatRow.IsTemplateNull() &&
				this.cmbTemplate.Text != m_CatRow.Template)
			{
				// Delete the field settings
				foreach (LFSettings.TemplateFieldsRow tfr in m_CatRow.GetTemplateFieldsRows())
				{
					tfr.Delete();
				}
			}
			// Map template name
			if (m_CatRow.IsTemplateNull() ||
				cmbTemplate.Text != m_CatRow.Template)
			{
				if (cmbTemplate.Text.Length > 0)
					m_CatRow.Template = cmbTemplate.Text;
				else
					m_CatRow.SetTemplateNull();
			}
			// Update current values
			DataView dv = dgLFFields.DataSource as DataView;
			if (dv != null)
			{
				foreach (DataRowView row in dv)
				{
					// Column 0 holds the template field name and column 1 the assigned value,
					// following the column order set in FillInFields.
					string lffield = row[0] as string;
					string newvalue = row[1] as string;
					SetFieldValue(lffield, newvalue);
				}
			}
		}
	}
}
