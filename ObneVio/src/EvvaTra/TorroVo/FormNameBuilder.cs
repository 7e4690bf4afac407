/*
 * Dialog for editing a string with $token$ placeholders. The caller sets IsFolder and TokenString,
 * calls InitDialog to set the title and text, and after OK reads TokenString from the text box.
 */
using System;
using System.Windows.Forms;

namespace ObneVio.EvvaTra.TorroVo
{
	/// <summary>
	/// Edits a document name, folder or field value and inserts the $token$s EvvaTra fills in.
	/// </summary>
	internal class FormNameBuilder : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label lblTokenString;
		private System.Windows.Forms.TextBox txtTokenString;
		private System.Windows.Forms.ListBox lstTokens;
		private System.Windows.Forms.Button btnInsert;
		private System.Windows.Forms.Button btnAccept;
		private System.Windows.Forms.Button btnCancel;
		private bool m_bIsFolder;
		private string m_strTokenString;

		public FormNameBuilder()
		{
			InitializeComponent();
		}

		private void InitializeComponent()
		{
			this.lblTokenString = new System.Windows.Forms.Label();
			this.txtTokenString = new System.Windows.Forms.TextBox();
			this.lstTokens = new System.Windows.Forms.ListBox();
			this.btnInsert = new System.Windows.Forms.Button();
			this.btnAccept = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.lblTokenString.Location = new System.Drawing.Point(8, 8);
			this.lblTokenString.Name = "lblTokenString";
			this.lblTokenString.Size = new System.Drawing.Size(272, 16);
			this.lblTokenString.Text = "Text with $tokens$:";
			this.txtTokenString.Location = new System.Drawing.Point(8, 28);
			this.txtTokenString.Name = "txtTokenString";
			this.txtTokenString.Size = new System.Drawing.Size(272, 20);
			this.txtTokenString.TabIndex = 0;
			this.lstTokens.Items.AddRange(new object[] { "hteid", "app", "catid", "data1", "year", "month", "day" });
			this.lstTokens.Location = new System.Drawing.Point(8, 56);
			this.lstTokens.Name = "lstTokens";
			this.lstTokens.Size = new System.Drawing.Size(184, 108);
			this.lstTokens.TabIndex = 1;
			this.lstTokens.DoubleClick += new EventHandler(this.btnInsert_Click);
			this.btnInsert.Location = new System.Drawing.Point(200, 56);
			this.btnInsert.Name = "btnInsert";
			this.btnInsert.Size = new System.Drawing.Size(80, 24);
			this.btnInsert.TabIndex = 2;
			this.btnInsert.Text = "Insert";
			this.btnInsert.Click += new EventHandler(this.btnInsert_Click);
			this.btnAccept.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnAccept.Location = new System.Drawing.Point(112, 172);
			this.btnAccept.Name = "btnAccept";
			this.btnAccept.Size = new System.Drawing.Size(80, 24);
			this.btnAccept.TabIndex = 3;
			this.btnAccept.Text = "OK";
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.Location = new System.Drawing.Point(200, 172);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(80, 24);
			this.btnCancel.TabIndex = 4;
			this.btnCancel.Text = "Cancel";
			this.AcceptButton = this.btnAccept;
			this.CancelButton = this.btnCancel;
			this.ClientSize = new System.Drawing.Size(288, 204);
			this.Controls.Add(this.lblTokenString);
			this.Controls.Add(this.txtTokenString);
			this.Controls.Add(this.lstTokens);
			this.Controls.Add(this.btnInsert);
			this.Controls.Add(this.btnAccept);
			this.Controls.Add(this.btnCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.ShowInTaskbar = false;
			this.ResumeLayout(false);
		}

		public bool IsFolder
		{
			set { m_bIsFolder = value; }
		}

		public string TokenString
		{
			get { return txtTokenString.Text; }
			set { m_strTokenString = value; }
		}

		public void InitDialog()
		{
			this.Text = m_bIsFolder ? "Folder Name" : "Document Name";
			this.txtTokenString.Text = m_strTokenString;
		}

		/// <summary>
		/// Handles both the Insert button and a double-click in the list. Picking "year" inserts
		/// "$year$"; with nothing selected, the text is left as it was.
		/// </summary>
		private void btnInsert_Click(object sender, System.EventArgs e)
		{
			// The token replaces the selection, or goes in at the caret.
			if (lstTokens.SelectedItem != null)
				txtTokenString.SelectedText = "$" + lstTokens.SelectedItem + "$";
		}
	}
}
