/*
 * Drives the configuration utility's TorroVo class and its dialogs FormFields, FormSettings and
 * DatabasePreparer without a user. The constructor copies the sample repository into a temporary
 * folder, points LFSO83LIB_DIR at it and sends the settings file there, so every test starts
 * without a saved file and Conn can log in as admin. Dialogs reaches private members by name.
 * While one is alive, it answers the dialogs the code shows with its queued DialogResults or
 * callbacks and records in Shown what appeared. Helpers build settings, open forms and fill
 * controls; the tests then assert on LFSettings rows, list views and the messages shown.
 */
extern alias TV;
using System;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using LFSO83Lib;
using ObneVio.EvvaTra.DALVOTOSettings;
using TV::ObneVio.EvvaTra.TorroVo;
using Xunit;

namespace ObneVio.Tests
{
	/// <summary>
	/// The configuration utility's jobs, started behind the licence check: FormFields and the steps
	/// of FormSettings get a stand-in connection to a copy of the sample repository.
	/// </summary>
	public class TorroVoTests : IDisposable
	{
		private readonly string m_strOldDir = Environment.CurrentDirectory;
		private readonly string m_strDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

		public TorroVoTests()
		{
			// Five levels up from the test assembly's folder is taken as the root that holds the
			// stubs folder.
			string root = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(typeof(TorroVoTests).Assembly.Location), "../../../../.."));
			Directory.CreateDirectory(Path.Combine(m_strDir, "repo"));
			File.Copy(Path.Combine(root, "stubs/LFSO83Lib/SampleRepository/Repo.xml"), Path.Combine(m_strDir, "repo/Repo.xml"));
			// Each test gets its own copy of Repo.xml, and the LFSO83Lib stub is pointed at it
			// through this variable.
			Environment.SetEnvironmentVariable("LFSO83LIB_DIR", Path.Combine(m_strDir, "repo"));
			Environment.CurrentDirectory = m_strDir;
			// Dispose resets this path to null.
			Dialogs.Set(typeof(DALVOTOSettingsFile), "s_strSettingsFile", Path.Combine(m_strDir, "settings.xml"));
		}

		public void Dispose()
		{
			Environment.CurrentDirectory = m_strOldDir;
			Environment.SetEnvironmentVariable("LFSO83LIB_DIR", null);
			Dialogs.Set(typeof(DALVOTOSettingsFile), "s_strSettingsFile", null);
			Directory.Delete(m_strDir, true);
		}

		private static LFConnection Conn()
		{
			// Logs into database Repo as admin on localhost and keeps only the current connection.
			return new LFApplicationClass().ConnectToDatabase("Repo", "localhost", "admin", "admin").CurrentConnection;
		}

		private static Control Ctl(Form form, string strName)
		{
			// Searches child controls recursively and takes the first match. A missing name throws
			// IndexOutOfRangeException.
			return form.Controls.Find(strName, true)[0];
		}

		/// <summary>Settings of repository Repo with a default category and category OTHER.</summary>
		private static LFSettings NewSettings()
		{
			LFSettings s = new LFSettings();
			LFSettings.SettingsRow sr = s.Settings.NewSettingsRow();
			sr.ScanType = "Client";
			sr.DatabaseName = "Repo";
			s.Settings.AddSettingsRow(sr);
			// OTHER is created first, so Category[0] is OTHER and Category[1] is the default.
			// AcceptChanges makes this the baseline that RejectChanges returns to.
			TorroVo.CreateNewCategory(s, "OTHER", false);
			TorroVo.CreateNewCategory(s, TorroVo.GetString("DefaultCategoryDisplay"), true);
			s.AcceptChanges();
			return s;
		}

		private static FormFields Fields(LFSettings.CategoryRow cr)
		{
			FormFields f = new FormFields();
			f.Connection = Conn();
			f.Row = cr;
			// The dataset comes from the row's own table, so the form edits the LFSettings the row
			// belongs to. InitDialog is called only once Connection, Row and UserSettings are set.
			f.UserSettings = (LFSettings)cr.Table.DataSet;
			f.InitDialog();
			return f;
		}

		/// <summary>Fills the properties dialog with valid values, leaving the control named skip empty.</summary>
		private static DialogResult Fill(Form f, string strID, string strSkip)
		{
			Ctl(f, "txtCatID").Text = strID;
			// Pairs of control name and value. For example, strSkip "cmbVolume" leaves the volume
			// box "" while the other three get their values.
			string[] values = { "txtDocumentName", "$hteid$", "cmbVolume", "DEFAULT", "txtFolder", @"Invoices\$year$", "cmbTemplate", "Invoice" };
			for (int i = 0; i < values.Length; i += 2)
				Ctl(f, values[i]).Text = values[i] == strSkip ? "" : values[i + 1];
			// Returning OK lets Fill serve directly as a queued dialog answer.
			return DialogResult.OK;
		}

		/// <summary>Presses OK as the form's closing sees it; true when the close is refused.</summary>
		private static bool CloseRefused(Form f)
		{
			f.DialogResult = DialogResult.OK;
			CancelEventArgs e = new CancelEventArgs();
			// OnClosing runs with DialogResult already OK, so the form's checks run as if OK were
			// pressed. A failing check sets Cancel.
			Dialogs.Call(f, "OnClosing", e);
			return e.Cancel;
		}

		private static FormSettings Settings(LFSettings s)
		{
			FormSettings f = new FormSettings();
			f.UserSettings = s;
			// The connection goes straight into the private field, so no login dialog is needed.
			Dialogs.Set(f, "m_lfconn", Conn());
			return f;
		}

		[Fact]
		public void StartShowsLoginWithSavedDatabaseThenStopsAtLicence()
		{
			NewSettings().WriteXml("settings.xml");
			string strShown = null;
			// The callback reads the database box before filling the login, so strShown records
			// the value prefilled from the saved settings.
			using (Dialogs d = new Dialogs((Func<Form, DialogResult>)(f =>
			{
				strShown = Ctl(f, "txtDatabase").Text;
				Ctl(f, "txtServerName").Text = "localhost";
				Ctl(f, "txtUserName").Text = "admin";
				Ctl(f, "txtPassword").Text = "admin";
				return DialogResult.OK;
			})))
			{
				// Run must get past the login and then fail at the licence check, whose message
				// contains IXHTE, having shown only FormLoginDB.
				Exception exc = Assert.ThrowsAny<Exception>(() => Dialogs.Call(new TorroVo(), "Run"));
				Assert.Contains("IXHTE", exc.Message);
				Assert.Equal(new[] { "FormLoginDB" }, d.Shown);
			}
			Assert.Equal("Repo", strShown);
		}

		[Theory]
		[InlineData(false)]
		[InlineData(true)]
		public void LoadSettingsStartsNewOnesOrAddsTheDefaultCategory(bool bFile)
		{
			if (bFile)
			{
				LFSettings s = NewSettings();
				// Deleting the default category before writing leaves a file without one, so
				// LoadSettings has to add it back.
				s.Category[1].Delete();
				s.WriteXml("settings.xml");
			}
			LFSettings loaded = (LFSettings)Dialogs.Call(new TorroVo(), "LoadSettings");
			LFSettings.CategoryRow[] cats = loaded.Settings[0].GetCategoryRows();
			// Without a file the settings are new: no database name, ScanType Client, and the
			// default as the only category. With the file, OTHER comes first and the re-added
			// default last.
			Assert.Equal(bFile ? "Repo" : null, loaded.Settings[0].IsDatabaseNameNull() ? null : loaded.Settings[0].DatabaseName);
			Assert.Equal("Client", loaded.Settings[0].ScanType);
			Assert.Equal(bFile ? 2 : 1, cats.Length);
			Assert.True(cats[cats.Length - 1].IsDefault);
			Assert.Equal("(Default)", cats[cats.Length - 1].CategoryID);
			Assert.Equal("$hteid$", cats[cats.Length - 1].DocumentName);
		}

		[Theory]
		[InlineData("Repo", "Repo")]
		[InlineData("Repo", "Other")]
		[InlineData(null, "Repo")]
		public void ChangedDatabaseClearsWhatDependedOnIt(string strStored, string strPicked)
		{
			LFSettings s = NewSettings();
			LFSettings.SettingsRow sr = s.Settings[0];
			// null is stored as DBNull, as for settings that never chose a database.
			sr["DatabaseName"] = (object)strStored ?? DBNull.Value;
			sr.DBServer = "localhost";
			sr.DBAskForLogin = true;
			LFSettings.CategoryRow cr = s.Category[0];
			cr.Template = "Invoice";
			cr.Folder = "Invoices";
			cr.Volume = "DEFAULT";
			LFSettings.TemplateFieldsRow tfr = s.TemplateFields.NewTemplateFieldsRow();
			tfr.LFField = "Vendor";
			tfr.DALVOTOField = "$hteid$";
			tfr.SetParentRow(cr);
			s.TemplateFields.AddTemplateFieldsRow(tfr);

			Dialogs.Call(new TorroVo(), "CheckDatabase", s, strPicked, "srv", "SMDB");

			// Worked cases: Repo to Repo changes nothing. Repo to Other clears server, login mode,
			// template, folder, volume and field mappings. null to Repo clears only server and
			// login mode.
			bool bChanged = strStored != strPicked, bCleared = bChanged && strStored != null;
			Assert.Equal(strPicked, sr.DatabaseName);
			Assert.Equal(bChanged, sr.IsDBServerNull() && sr.IsDBAskForLoginNull());
			Assert.Equal(bCleared, cr.IsTemplateNull() && cr.IsFolderNull() && cr.IsVolumeNull());
			Assert.Equal(bCleared ? 0 : 1, cr.GetTemplateFieldsRows().Length);
		}

		[Theory]
		[InlineData("", "New Category 1")]
		[InlineData("New Category|New Category 2|New Category 10", "New Category 11")]
		[InlineData("New Category 1|New Category  5|New Category 7b|new category 9|NEW CATEGORY 8", "New Category 6")]
		public void NewCategoryGetsTheNextNumberAndCancelDiscardsIt(string strIDs, string strExpected)
		{
			LFSettings s = NewSettings();
			// The expected names show the rule: one more than the highest number after "New
			// Category". So 2 and 10 give 11, not the gap 3. "New Category  5" counts, while "7b"
			// and the other casings do not, so 5 gives 6.
			foreach (string id in strIDs.Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries))
				TorroVo.CreateNewCategory(s, id, false);
			int nCount = s.Category.Rows.Count;
			string strName = null;
			FormSettings f = Settings(s);
			// The properties dialog is cancelled after the proposed CategoryID is read, so neither
			// the table nor the list may grow.
			using (new Dialogs((Func<Form, DialogResult>)(ff => { strName = ((FormFields)ff).Row.CategoryID; return DialogResult.Cancel; })))
				Dialogs.Call(f, "OnNewButtonClick", null, EventArgs.Empty);
			Assert.Equal(strExpected, strName);
			Assert.Equal(nCount, s.Category.Rows.Count);
			Assert.Empty(((ListView)Dialogs.Get(f, "lstCategories")).Items);
		}

		[Fact]
		public void AddedCategoryGoesBeforeTheDefaultAndRemoveAsksAndSparesTheDefault()
		{
			LFSettings s = NewSettings();
			FormSettings f = Settings(s);
			ListView lst = (ListView)Dialogs.Get(f, "lstCategories");
			// The form was never loaded, so the default item is added by hand, tagged with its
			// row.
			lst.Items.Add(new ListViewItem("(Default)") { Tag = s.Category[1] });
			GC.KeepAlive(lst.Handle); // Mono's ListView selects items only once its handle exists
			using (new Dialogs((Func<Form, DialogResult>)(ff => Fill(ff, "INV", null))))
				Dialogs.Call(f, "OnNewButtonClick", null, EventArgs.Empty);
			// The new category goes before the default, and its third column shows the template.
			Assert.Equal(new[] { "INV", "(Default)" }, new[] { lst.Items[0].Text, lst.Items[1].Text });
			Assert.Equal("Invoice", lst.Items[0].SubItems[2].Text);

			lst.SelectedIndices.Clear();
			lst.Items[1].Selected = true;
			// With the default selected, Remove is disabled and the Delete key asks nothing, so
			// the queued Yes goes unused.
			Dialogs.Call(f, "OnCategoryActivate", null, EventArgs.Empty);
			Assert.False(((Button)Dialogs.Get(f, "btnRemove")).Enabled);
			using (Dialogs d = new Dialogs(DialogResult.Yes))
			{
				Dialogs.Call(f, "OnCategoriesKeyDown", null, new KeyEventArgs(Keys.Delete));
				Assert.Empty(d.Shown);
			}

			lst.SelectedIndices.Clear();
			lst.Items[0].Selected = true;
			Dialogs.Call(f, "OnCategoryActivate", null, EventArgs.Empty);
			// Delete answered No keeps both items. Remove answered Yes then drops INV, both times
			// asking CategoryRemove, which leaves the two categories NewSettings made.
			using (Dialogs d = new Dialogs(DialogResult.No, DialogResult.Yes))
			{
				Dialogs.Call(f, "OnCategoriesKeyDown", null, new KeyEventArgs(Keys.Delete));
				Assert.Equal(2, lst.Items.Count);
				Dialogs.Call(f, "OnRemoveButtonClick", null, EventArgs.Empty);
				Assert.Equal(new[] { TorroVo.GetString("CategoryRemove"), TorroVo.GetString("CategoryRemove") }, d.Shown);
			}
			Assert.Single(lst.Items);
			Assert.Equal(2, s.Category.Rows.Count);
		}

		[Fact]
		public void PropertiesListTheRepositoryAndOkWritesTheRow()
		{
			LFSettings s = NewSettings();
			LFSettings.CategoryRow cr = s.Category[0];
			FormFields f = Fields(cr);
			ComboBox cmbTemplate = (ComboBox)Ctl(f, "cmbTemplate"), cmbVolume = (ComboBox)Ctl(f, "cmbVolume");
			// The combo boxes list the templates and volumes of the sample repository copy.
			Assert.Equal(new object[] { "Invoice", "Empty" }, cmbTemplate.Items.Cast<object>().ToArray());
			Assert.Equal(new object[] { "DEFAULT", "ARCHIVE" }, cmbVolume.Items.Cast<object>().ToArray());

			Fill(f, "INV", null);
			// The grid gets the five fields of template Invoice. Only the first, given a value in
			// column 1, is saved as a mapping.
			Dialogs.Call(f, "OnTemplateChange", null, EventArgs.Empty);
			DataView dv = (DataView)((DataGrid)Ctl(f, "dgLFFields")).DataSource;
			Assert.Equal(5, dv.Count);
			dv[0][1] = "$datavendor$";
			Assert.False(CloseRefused(f));
			Assert.Equal(new[] { "INV", "$hteid$", "DEFAULT", @"Invoices\$year$", "Invoice" }, new[] { cr.CategoryID, cr.DocumentName, cr.Volume, cr.Folder, cr.Template });
			Assert.Equal("Vendor=$datavendor$", cr.GetTemplateFieldsRows()[0].LFField + "=" + cr.GetTemplateFieldsRows()[0].DALVOTOField);
			Assert.Single(cr.GetTemplateFieldsRows());
		}

		[Theory]
		[InlineData("", null, "CategoryIDNotSet")]
		[InlineData("OTHER", null, "CategoryIDDuplicate")]
		[InlineData("INV", "txtDocumentName", "DocumentNameNotSet")]
		[InlineData("INV", "cmbVolume", "VolumeNotSet")]
		[InlineData("INV", "txtFolder", "FolderNotSet")]
		[InlineData("INV", "cmbTemplate", "TemplateNotSet")]
		public void FailedCheckKeepsThePropertiesOpen(string strID, string strSkip, string strMessage)
		{
			// CreateNewCategory returns the new row NEW, which sits beside OTHER, so "OTHER" as
			// its ID is a duplicate.
			FormFields f = Fields(TorroVo.CreateNewCategory(NewSettings(), "NEW", false));
			Fill(f, strID, strSkip);
			using (Dialogs d = new Dialogs(DialogResult.OK))
			{
				Assert.True(CloseRefused(f));
				// Exactly one message, for the failing check, is shown, and the close is refused.
				Assert.Equal(new[] { TorroVo.GetString(strMessage) }, d.Shown);
			}
		}

		[Theory]
		[InlineData("Invoice", "$x$")]
		[InlineData("Empty", null)]
		public void SaveFieldSettingsKeepsValuesOnlyForTheSameTemplate(string strTemplate, string strCode)
		{
			LFSettings s = NewSettings();
			LFSettings.CategoryRow cr = s.Category[0];
			cr.Template = "Invoice";
			// Vendor and Code both start mapped to $x$, and then Vendor is cleared in the grid.
			foreach (string field in new[] { "Vendor", "Code" })
			{
				LFSettings.TemplateFieldsRow tfr = s.TemplateFields.NewTemplateFieldsRow();
				tfr.LFField = field;
				tfr.DALVOTOField = "$x$";
				tfr.SetParentRow(cr);
				s.TemplateFields.AddTemplateFieldsRow(tfr);
			}
			FormFields f = Fields(cr);
			DataView dv = (DataView)((DataGrid)Ctl(f, "dgLFFields")).DataSource;
			Assert.Equal("$x$", dv[1][1]);
			dv[0][1] = "";
			Ctl(f, "cmbTemplate").Text = strTemplate;
			// Keeping Invoice keeps Code and drops the cleared Vendor. Switching to Empty reloads
			// the grid, so no mapping survives.
			if (strTemplate != "Invoice")
				Dialogs.Call(f, "OnTemplateChange", null, EventArgs.Empty);
			Dialogs.Call(f, "SaveFieldSettings");
			Assert.Equal(strTemplate, cr.Template);
			Assert.Equal(strCode == null ? 0 : 1, cr.GetTemplateFieldsRows().Length);
			if (strCode != null)
				Assert.Equal("Code", cr.GetTemplateFieldsRows()[0].LFField);
		}

		[Fact]
		public void TokenBuildersAndFolderBrowserFillTheirBoxes()
		{
			FormFields f = Fields(NewSettings().Category[0]);
			// Answers a token builder by picking "year" and inserting it at the end of the text,
			// so the token is appended.
			Func<Form, DialogResult> year = nb =>
			{
				((ListBox)Ctl(nb, "lstTokens")).SelectedItem = "year";
				TextBox tb = (TextBox)Ctl(nb, "txtTokenString");
				tb.Select(tb.TextLength, 0);
				((Button)Ctl(nb, "btnInsert")).PerformClick();
				return DialogResult.OK;
			};
			Ctl(f, "txtFolder").Text = @"Invoices\2024";
			Func<Form, DialogResult> ok = fb => { ((Button)Ctl(fb, "cmdOK")).PerformClick(); return DialogResult.OK; };
			// Answered in order: the name token builder, the folder browser's OK, then the folder
			// token builder.
			using (Dialogs d = new Dialogs(year, ok, year))
			{
				Dialogs.Call(f, "btnNameToken_Click", null, EventArgs.Empty);
				Dialogs.Call(f, "btnFolderBrowser_Click", null, EventArgs.Empty);
				Dialogs.Call(f, "btnFolderToken_Click", null, EventArgs.Empty);
				Assert.Equal(3, d.Shown.Count);
			}
			Assert.Equal("$hteid$$year$", Ctl(f, "txtDocumentName").Text);
			// The browser puts the repository name before the typed folder, and the token follows.
			Assert.Equal(@"Repo\Invoices\2024$year$", Ctl(f, "txtFolder").Text);

			TV::ObneVio.Controls.DataGridTextBoxClickEventArgs e;
			using (new Dialogs(year))
			{
				// The arguments are kept in an array so the event args can be read back after the
				// handler runs.
				object[] args = { null, new TV::ObneVio.Controls.DataGridTextBoxClickEventArgs("$hteid$", 0) };
				Dialogs.Call(f, "FieldButtonClicked", args);
				e = (TV::ObneVio.Controls.DataGridTextBoxClickEventArgs)args[1];
			}
			Assert.True(e.Accept);
			Assert.Equal("$hteid$$year$", e.CellValue);
		}

		[Theory]
		[InlineData("", "db", "a", "a", "DBServerNotSet")]
		[InlineData("srv", "", "a", "a", "DBDatabaseNotSet")]
		[InlineData("srv", "db", "a", "b", "DBPasswordsDontMatch")]
		public void DatabaseChecksKeepTheSettingsOpen(string strServer, string strDatabase, string strPw1, string strPw2, string strMessage)
		{
			FormSettings f = Settings(NewSettings());
			// Each case breaks one check with the save-login mode chosen. The refused close leaves
			// DBServer unset in the settings.
			string[] values = { "txtDBServer", strServer, "txtDBDatabase", strDatabase, "txtDBPassword1", strPw1, "txtDBPassword2", strPw2 };
			for (int i = 0; i < values.Length; i += 2)
				Ctl(f, values[i]).Text = values[i + 1];
			((RadioButton)Ctl(f, "radioDBSaveLogin")).Checked = true;
			using (Dialogs d = new Dialogs(DialogResult.OK))
			{
				Assert.True(CloseRefused(f));
				Assert.Equal(new[] { TorroVo.GetString(strMessage) }, d.Shown);
			}
			Assert.True(f.UserSettings.Settings[0].IsDBServerNull());
		}

		[Theory]
		[InlineData("radioDBWA", false, false)]
		[InlineData("radioDBAskUserForLogin", true, false)]
		[InlineData("radioDBSaveLogin", false, false)]
		[InlineData("radioDBSaveLogin", false, true)]
		public void GatherDBSettingsStoresTheLoginMode(string strRadio, bool bAsk, bool bTyped)
		{
			LFSettings s = NewSettings();
			s.Settings[0].DBUser = "old";
			s.Settings[0].DBPassword = "stored";
			FormSettings f = Settings(s);
			Ctl(f, "txtDBServer").Text = "srv";
			Ctl(f, "txtDBDatabase").Text = "db";
			Ctl(f, "txtDBUserName").Text = "sa";
			((RadioButton)Ctl(f, strRadio)).Checked = true;
			// When false, the password box counts as untyped and the stored password is kept.
			Dialogs.Set(f, "m_bUpdatePassword", bTyped);
			Ctl(f, "txtDBPassword1").Text = "secret";
			Dialogs.Call(f, "GatherDBSettings");

			LFSettings.SettingsRow sr = s.Settings[0];
			Assert.Equal("srv/db", sr.DBServer + "/" + sr.DBDatabase);
			Assert.Equal(bAsk, sr.DBAskForLogin);
			bool bSaved = strRadio == "radioDBSaveLogin";
			Assert.Equal(bSaved ? "sa" : null, sr.IsDBUserNull() ? null : sr.DBUser);
			string strPassword = sr.IsDBPasswordNull() ? null : sr.DBPassword;
			// Worked cases: only save-login stores user sa. A typed password is stored encrypted,
			// so it is decrypted to compare with "secret"; otherwise "stored" stays. The other
			// modes leave both null.
			Assert.Equal(!bSaved ? null : bTyped ? "secret" : "stored", bTyped ? SecureData.LFSecureData.Decrypt(strPassword) : strPassword);
		}

		private static string SqlServer()
		{
			// The SQL stub's port comes from SQLSTUB_PORT.
			return "localhost," + Environment.GetEnvironmentVariable("SQLSTUB_PORT");
		}

		[Fact]
		public void PrepareDatabaseLogsInAgainAfterAFailureAndCreatesTheTable()
		{
			DatabasePreparer p = new DatabasePreparer();
			p.Server = SqlServer();
			// A random name gives a new database on each run.
			p.Database = "tv" + Path.GetRandomFileName().Replace(".", "");
			p.UserName = "sa";
			p.Password = "wrong";
			Func<Form, DialogResult> right = f => { Ctl(f, "txtPassword").Text = "secret"; return DialogResult.OK; };
			// The first call shows three dialogs: second is the login-failed message for "wrong",
			// third the login form where "secret" is typed. The remaining OK and Cancel serve the
			// later calls, and Cancel makes the third return false.
			using (Dialogs d = new Dialogs(DialogResult.OK, DialogResult.OK, right, DialogResult.OK, DialogResult.Cancel))
			{
				Assert.True(p.PrepareDatabase());
				Assert.Equal(3, d.Shown.Count);
				Assert.StartsWith(TorroVo.GetString("DBLoginFailed"), d.Shown[1]);
				Assert.True(p.PrepareDatabase());
				Assert.False(p.PrepareDatabase());
			}
			using (SqlConnection conn = new SqlConnection("Data Source=" + p.Server + ";Initial Catalog=" + p.Database + ";User ID=sa;Password=secret"))
			{
				conn.Open();
				// sp_tables returns a row only if the DALVOTOLookup table was created.
				Assert.True(new SqlCommand("exec sp_tables 'DALVOTOLookup'", conn).ExecuteReader().HasRows);
			}
		}

		[Theory]
		[InlineData("radioDBAskUserForLogin", "DBPrepareSuccess")]
		[InlineData("radioDBWA", "DBPrepareFailed")]
		public void PrepareDatabaseButtonTellsSuccessOrFailure(string strRadio, string strMessage)
		{
			FormSettings f = Settings(NewSettings());
			Ctl(f, "txtDBServer").Text = SqlServer();
			Ctl(f, "txtDBDatabase").Text = "tvprepare";
			((RadioButton)Ctl(f, strRadio)).Checked = true;
			Func<Form, DialogResult> login = ff => { Ctl(ff, "txtUserName").Text = "dalvoto"; Ctl(ff, "txtPassword").Text = "dalvoto"; return DialogResult.OK; };
			// radioDBWA gets a plain OK as first answer; asking for login gets the dalvoto
			// credentials. The last message shown tells success or failure.
			using (Dialogs d = new Dialogs(strRadio == "radioDBWA" ? (object)DialogResult.OK : login, DialogResult.OK))
			{
				Dialogs.Call(f, "OnDBPrepareClick", null, EventArgs.Empty);
				Assert.StartsWith(TorroVo.GetString(strMessage), d.Shown[d.Shown.Count - 1]);
			}
		}

		[Fact]
		public void ApplyWritesSettingsThatEvvaTraReadsAndCancelDropsTheRest()
		{
			LFSettings s = NewSettings();
			FormSettings f = Settings(s);
			f.ApplyChanges += us => Dialogs.Call(new TorroVo(), "SaveChanges", us);
			string[] values = { "txtDBServer", "srv", "txtDBDatabase", "db", "txtDBUserName", "sa", "txtDBPassword1", "pw", "txtDBPassword2", "pw" };
			for (int i = 0; i < values.Length; i += 2)
				Ctl(f, values[i]).Text = values[i + 1];
			((RadioButton)Ctl(f, "radioDBSaveLogin")).Checked = true;
			Dialogs.Set(f, "m_bUpdatePassword", true);
			Dialogs.Call(f, "OnApplyButtonClick", null, EventArgs.Empty);

			TorroVo.CreateNewCategory(s, "LATER", false);
			s.Settings[0].DBServer = "later";
			// Rejecting returns to the state at Apply, so Apply accepted the changes: the later
			// category and server are dropped.
			s.RejectChanges();
			Assert.Equal("srv", s.Settings[0].DBServer);
			Assert.Equal(2, s.Category.Rows.Count);

			using (ObneVio.EvvaTra.EvvaTra.DALVOTOInterface evvatra = new ObneVio.EvvaTra.EvvaTra.DALVOTOInterface())
				Assert.Equal("srv db sa pw", string.Join(" ", evvatra.DBServer, evvatra.DBDatabase, evvatra.DBUser, evvatra.DBPassword));
		}

		[Theory]
		[InlineData(true, 0, "/html/categoriestab.htm")]
		[InlineData(true, 1, "/html/databaseinformationtab.htm")]
		[InlineData(false, 0, "/html/generaltab.htm")]
		[InlineData(false, 1, "/html/fieldstab.htm")]
		public void HelpOpensTheTabsTopic(bool bSettings, int nTab, string strTopic)
		{
			string viewer = Path.Combine(m_strDir, "viewer"), args = Path.Combine(m_strDir, "args");
			// A shell script stands in for the help viewer and writes its first argument to the
			// args file.
			File.WriteAllText(viewer, "#!/bin/sh\necho \"$1\" > '" + args + "'\n");
			System.Diagnostics.Process.Start("chmod", "+x " + viewer).WaitForExit();
			Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", viewer);
			Form f = bSettings ? (Form)Settings(NewSettings()) : new FormFields();
			((TabControl)Dialogs.Get(f, bSettings ? "tabControl1" : "tabCategory")).SelectedIndex = nTab;
			Dialogs.Call(f, "OnHelp", null, EventArgs.Empty);
			// The viewer runs in its own process, so the test polls up to 100 times 50 ms, five
			// seconds.
			for (int i = 0; i < 100 && !File.Exists(args); i++)
				System.Threading.Thread.Sleep(50);
			Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", null);
			string chm = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "IntegrationExpressDALVOTO.chm");
			// The selected tab picks the topic, appended after "::" to the .chm beside the
			// executable.
			Assert.Equal(chm + "::" + strTopic, File.ReadAllText(args).Trim());
		}
	}
}
