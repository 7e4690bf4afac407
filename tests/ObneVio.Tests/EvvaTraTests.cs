/*
 * Runs the command processor's jobs end to end and checks what they leave in the repository's
 * Repo.xml, the SQL lookup table and the imaging client's client.log. Each test instance copies
 * the sample repository into its own temporary folder, points the libraries there through
 * environment variables, makes that folder current, writes settings.xml and creates an empty
 * DALVOTOLookup table in a database of its own. Modal windows are answered by Dialogs, and private
 * members are reached through its reflection helpers. Print and Delete are expected to stop at the
 * IXHTE licence check, because the repository server's HasFeature answers false for every feature;
 * their remaining steps are then called one by one.
 */
extern alias TV;
using System;
using System.Collections.Specialized;
using System.Data.SqlClient;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using LFIMAGEENABLE80Lib;
using LFSESSIONLib;
using LFSO83Lib;
using ObneVio.EvvaTra.EvvaTra;
using ObneVio.SecureData;
using Xunit;
using EvvaTraApp = ObneVio.EvvaTra.EvvaTra.EvvaTra;

namespace ObneVio.Tests
{
	/// <summary>
	/// The command processor's jobs on a copy of the sample repository, a fresh lookup database on
	/// the SQL stand-in (localhost,$SQLSTUB_PORT) and settings.xml in a temporary current folder.
	/// </summary>
	public class EvvaTraTests : IDisposable
	{
		/// <summary>
		/// Static, so one client folder serves every test in the class; the environment variable
		/// pointing to it is set once, in the static constructor.
		/// </summary>
		private static readonly string s_strClientDir = Path.Combine(Path.GetTempPath(), "evvatra-client-" + Path.GetRandomFileName());
		private readonly string m_strOldDir = Environment.CurrentDirectory;
		private readonly string m_strDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
		/// <summary>
		/// A new name for each test instance. The SQL server opens one SQLite file per database
		/// name, creating it on first use, so every test starts with an empty lookup database.
		/// </summary>
		private readonly string m_strDb = "t" + Guid.NewGuid().ToString("N");

		static EvvaTraTests()
		{
			Environment.SetEnvironmentVariable("LFIMAGEENABLE80LIB_DIR", s_strClientDir);
		}

		public EvvaTraTests()
		{
			// Five levels up from the test assembly's folder, where the stubs folder with the
			// sample repository is expected.
			string root = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(typeof(EvvaTraTests).Assembly.Location), "../../../../.."));
			Directory.CreateDirectory(Path.Combine(m_strDir, "repo"));
			File.Copy(Path.Combine(root, "stubs/LFSO83Lib/SampleRepository/Repo.xml"), Path.Combine(m_strDir, "repo/Repo.xml"));
			Environment.SetEnvironmentVariable("LFSO83LIB_DIR", Path.Combine(m_strDir, "repo"));
			Environment.SetEnvironmentVariable("LFSESSIONLIB_FILE", Path.Combine(m_strDir, "login.xml"));
			// The client folder is shared, so it is emptied here; otherwise client.log would still
			// hold an earlier test's calls.
			if (Directory.Exists(s_strClientDir))
				Directory.Delete(s_strClientDir, true);
			// Settings() writes settings.xml by a relative path, so the current folder must be
			// switched first.
			Environment.CurrentDirectory = m_strDir;
			Settings();
			// HTEID is the primary key, so a second row with the same id fails;
			// ScanWithTakenIdDeletesNewDocumentAgain depends on that.
			Sql("CREATE TABLE DALVOTOLookup (HTEID char(20) PRIMARY KEY, LFID char(20) NOT NULL)");
		}

		public void Dispose()
		{
			// Restores the process-wide state changed by the constructor, so the next test starts
			// clean.
			Environment.CurrentDirectory = m_strOldDir;
			Environment.SetEnvironmentVariable("LFSO83LIB_DIR", null);
			Environment.SetEnvironmentVariable("LFSESSIONLIB_FILE", null);
			Directory.Delete(m_strDir, true);
		}

		/// <summary>
		/// Writes settings.xml: category INV (template Invoice) and category DEF (no folder, no
		/// volume); the SQL account's password is encrypted by the configuration utility's code.
		/// </summary>
		private void Settings(bool bAsk = false, string strDefault = "true", string strScan = "Client", string strDb = null)
		{
			// DBServer takes the "host,port" form, here the SQL server's port from SQLSTUB_PORT.
			// Category INV's folder and name use $year$, $app$ and $hteid$, so id 2002 with app AP
			// is filed as Invoices\<this year>\AP\Invoice 2002.
			File.WriteAllText("settings.xml", "<LFSettings><Settings><DatabaseName>Repo</DatabaseName><ServerName>localhost</ServerName>" +
				"<DatabaseType>SMDB</DatabaseType><ScanType>" + strScan + "</ScanType><DBServer>localhost," + Environment.GetEnvironmentVariable("SQLSTUB_PORT") +
				"</DBServer><DBDatabase>" + (strDb ?? m_strDb) + "</DBDatabase><DBUser>dalvoto</DBUser><DBPassword>" + TV::ObneVio.SecureData.LFSecureData.Encrypt("dalvoto") +
				"</DBPassword><DBAskForLogin>" + (bAsk ? "true" : "false") + "</DBAskForLogin>" +
				"<Category><CategoryID>INV</CategoryID><IsDefault>false</IsDefault><Template>Invoice</Template><Folder>Invoices\\$year$\\$app$</Folder>" +
				"<Volume>ARCHIVE</Volume><DocumentName>Invoice $hteid$</DocumentName>" +
				"<TemplateFields><LFField>Vendor</LFField><DALVOTOField>$dataVendor$</DALVOTOField></TemplateFields>" +
				"<TemplateFields><LFField>Code</LFField><DALVOTOField>$catid$</DALVOTOField></TemplateFields></Category>" +
				"<Category><CategoryID>DEF</CategoryID><IsDefault>" + strDefault + "</IsDefault><DocumentName>Doc $hteid$</DocumentName></Category></Settings></LFSettings>");
		}

		private object Sql(string strSql, params object[] values)
		{
			// Goes through the application's own GetConnectionString, so the tests reach the
			// lookup database the same way the application does.
			using (SqlConnection conn = new SqlConnection(EvvaTraApp.GetConnectionString("localhost," + Environment.GetEnvironmentVariable("SQLSTUB_PORT"), m_strDb, "dalvoto", "dalvoto")))
			{
				conn.Open();
				SqlCommand cmd = new SqlCommand(strSql, conn);
				// Binds values as @p0, @p1 and so on, in order; any SQL given here must use those
				// names.
				for (int i = 0; i < values.Length; i++)
					cmd.Parameters.AddWithValue("@p" + i, values[i]);
				// ExecuteScalar returns null when no row comes back. The SQL server sends every
				// column as nvarchar, so a stored LFID is read back as a string, such as "5".
				return cmd.ExecuteScalar();
			}
		}

		private void AddRow(string strHTEID, string strLFID)
		{
			Sql("INSERT INTO DALVOTOLookup VALUES (@p0, @p1)", strHTEID, strLFID);
		}

		/// <summary>Writes the command file and returns its path.</summary>
		private string Cmd(string strAction, string strImage, string strFields = "")
		{
			string path = Path.Combine(m_strDir, "command.xml");
			// strImage holds the Image element's attributes, written as raw XML text; strFields
			// holds any Field elements that follow it.
			File.WriteAllText(path, "<ImageData><Action>" + strAction + "</Action><Image " + strImage + " />" + strFields + "</ImageData>");
			return path;
		}

		/// <summary>Marks the repository login as done (admin/admin), for tests of other steps.</summary>
		private static EvvaTraApp LoggedIn(EvvaTraApp app)
		{
			// Sets the private login fields of m_DALVOTOInfo, so ProcessCommand finds a login
			// already given and shows no login form.
			object info = Dialogs.Get(app, "m_DALVOTOInfo");
			Dialogs.Set(info, "m_bGotLoginInfo", true);
			Dialogs.Set(info, "m_strUserName", "admin");
			Dialogs.Set(info, "m_strPassword", "admin");
			return app;
		}

		private static Func<Form, DialogResult> Login(string strUser, string strPassword)
		{
			// Fills the login form's two text boxes and accepts it. Dialogs runs this when the
			// form is the newest modal window.
			return f =>
			{
				Dialogs.SetText(f, "txtUserName", strUser);
				Dialogs.SetText(f, "txtPassword", strPassword);
				return DialogResult.OK;
			};
		}

		private static string ClientLog()
		{
			string path = Path.Combine(s_strClientDir, "client.log");
			// No client.log means the client has made no call since the constructor emptied the
			// folder; that is read as an empty log.
			return File.Exists(path) ? File.ReadAllText(path) : "";
		}

		private XmlElement RepoDoc(string strName)
		{
			// Loads Repo.xml afresh on each call, so the result reflects what the code under test
			// has just written. It returns null when no document of that name exists.
			XmlDocument doc = new XmlDocument();
			doc.Load(Path.Combine(m_strDir, "repo/Repo.xml"));
			return (XmlElement)doc.SelectSingleNode("//Document[@name='" + strName + "']");
		}

		private static LFWScanner Scanner(string strUser)
		{
			LFWScanner s = new LFWScanner(new ImageEnableClass());
			// Connects with the user name as both the user and the password, so "viewer" connects
			// with viewer's own rights.
			Dialogs.Set(s, "m_lfdb", new LFApplicationClass().ConnectToDatabase("Repo", "localhost", strUser, strUser));
			return s;
		}

		[Fact]
		public void ViewShowsPageOneOfTheLookedUpEntry()
		{
			AddRow("1001", "5");
			EvvaTraApp app = new EvvaTraApp(Cmd("View", "id=\"1001\""), false);
			using (Dialogs d = new Dialogs(Login("admin", "admin")))
			{
				app.ProcessCommand();
				// Only the login form appears; it is answered with the admin account.
				Assert.Equal(new[] { "FormLoginInfo" }, d.Shown);
			}
			// The last argument 2 is the SMDB database type from settings.xml;
			// ClientLogsInOnlyWhenNeeded shows Standalone giving 1.
			Assert.Contains("Login(Repo, localhost, admin, 2)", ClientLog());
			Assert.Contains("ViewPage(5, 1)", ClientLog());
		}

		[Fact]
		public void ScanFilesNewDocumentRecordsItAndOpensScanWindow()
		{
			EvvaTraApp app = LoggedIn(new EvvaTraApp(Cmd("Scan", "id=\"2002\" app=\"AP\" catid=\"INV\"", "<Field name=\"dataVendor\" value=\"ACME Corp\" />"), false));
			app.ProcessCommand();
			// The expected path comes from the INV template: folder Invoices\$year$\$app$ and name
			// Invoice $hteid$.
			int id = new LFApplicationClass().ConnectToDatabase("Repo", "localhost", "admin", "admin").GetEntryByPath("Invoices\\" + DateTime.Now.Year + "\\AP\\Invoice 2002").ID;
			XmlElement doc = RepoDoc("Invoice 2002");
			Assert.Equal("ARCHIVE", doc.GetAttribute("volume"));
			Assert.Equal("Invoice", doc.GetAttribute("template"));
			// The Vendor value comes from the command's dataVendor field through the $dataVendor$
			// token, and Code comes from $catid$.
			Assert.Equal("ACME Corp", doc.SelectSingleNode("Value[@name='Vendor']").InnerText);
			Assert.Equal("INV", doc.SelectSingleNode("Value[@name='Code']").InnerText);
			// The lookup table stores the new entry's id as text, so it is compared with the id's
			// string form.
			Assert.Equal(id.ToString(), Sql("SELECT LFID FROM DALVOTOLookup WHERE HTEID = @p0", "2002"));
			Assert.Contains("ShowScanWindow(" + id + ")", ClientLog());
		}

		[Fact]
		public void PrintStopsAtLicenceAndPrintsFromBehindIt()
		{
			AddRow("1001", "5");
			EvvaTraApp app = LoggedIn(new EvvaTraApp(Cmd("Print", "id=\"1001\""), false));
			Assert.Contains("IXHTE", Assert.Throws<EvvaTraApp.ActionFailedException>(() => app.ProcessCommand()).Message);
			// Behind the check: lookup, client login, print.
			int lfid = (int)Dialogs.Call(app, "FindLFID", "1001");
			IImageEnable ie = (IImageEnable)Dialogs.Get(app, "m_ImageEnable");
			EvvaTraApp.LFWLogin(ie, "Repo", "localhost", "admin", "admin", "SMDB");
			ie.PrintDocument(lfid);
			Assert.Contains("PrintDocument(5)", ClientLog());
		}

		[Fact]
		public void DeleteStopsAtLicenceAndDeletesFromBehindIt()
		{
			AddRow("1001", "5");
			EvvaTraApp app = LoggedIn(new EvvaTraApp(Cmd("Delete", "id=\"1001\""), false));
			Assert.Contains("IXHTE", Assert.Throws<EvvaTraApp.ActionFailedException>(() => app.ProcessCommand()).Message);
			// The failed command must leave the document in place.
			Assert.NotNull(RepoDoc("Invoice 1001"));
			// Behind the check: lookup, entry right, document deleted, lookup row removed.
			LFDatabase db = new LFApplicationClass().ConnectToDatabase("Repo", "localhost", "admin", "admin");
			ILFDocument doc = (ILFDocument)db.GetEntryByID((int)Dialogs.Call(app, "FindLFID", "1001"));
			Assert.True(doc.EffectiveRights.get_HasRight(Access_Right.LFPermission_DeleteDocument));
			doc.Delete();
			// Removes the lookup row; after that, FindLFID must throw LFIDNotFoundException.
			// Dialogs.Call rethrows the inner exception, so Assert.Throws sees that type and not
			// TargetInvocationException.
			Dialogs.Call(app, "DeleteDocument", "1001");
			Assert.Null(RepoDoc("Invoice 1001"));
			Assert.Throws<EvvaTraApp.LFIDNotFoundException>(() => Dialogs.Call(app, "FindLFID", "1001"));
		}

		/// <summary>
		/// A remembered login is never verified (the licence stand-in refuses, and with no handler
		/// nothing verifies it), so the dialog shows; /l starts it with "remember" unchecked. An
		/// empty user name is remembered as &lt;wa&gt;.
		/// </summary>
		[Theory]
		[InlineData(false, true, "<wa>", "pw")]
		[InlineData(false, false, "<wa>", "pw")]
		[InlineData(true, true, "admin", "admin")]
		public void LoginDialogRemembersEncryptedUnlessForced(bool bForce, bool bHandler, string strStoredUser, string strStoredPassword)
		{
			// Remembered repository login, set to admin with an encrypted password; it is checked
			// afterwards against what the dialog stored.
			LoginInfoClass li = new LoginInfoClass();
			li.Username = "admin";
			li.Password = LFSecureData.Encrypt("admin");
			string path = Cmd("View", "id=\"1\"");
			// bHandler chooses whether the login info comes from an EvvaTraApp built with bForce
			// or from a DALVOTOInterface built directly.
			DALVOTOInterface info = bHandler ? (DALVOTOInterface)Dialogs.Get(new EvvaTraApp(path, bForce), "m_DALVOTOInfo") : new DALVOTOInterface(path);
			// Starts at bForce, so the check below can only pass if the dialog callback ran and
			// read the check box.
			bool bRemember = bForce;
			using (Dialogs d = new Dialogs((Func<Form, DialogResult>)(f =>
			{
				bRemember = ((CheckBox)f.Controls.Find("chkRemember", true)[0]).Checked;
				return Login("", "pw")(f);
			})))
			{
				// Reading User opens the login form; it is answered with an empty user name and
				// "pw".
				Assert.Equal("", info.User);
				Assert.Equal("pw", info.Password);
				Assert.Single(d.Shown);
			}
			// With /l forcing the login, the "remember" box starts unchecked.
			Assert.Equal(!bForce, bRemember);
			Assert.Equal(strStoredUser, li.Username);
			Assert.Equal(LFSecureData.Encrypt(strStoredPassword), li.Password);
		}

		[Fact]
		public void CancelledLoginEndsRunSilently()
		{
			AddRow("1001", "5");
			string path = Cmd("View", "id=\"1001\"");
			using (Dialogs d = new Dialogs(DialogResult.Cancel))
			{
				// Main is given the command file directly; cancelling the login form must end the
				// run with no message box and no view.
				EvvaTraApp.Main(new[] { path });
				Assert.Equal(new[] { "FormLoginInfo" }, d.Shown);
			}
			Assert.DoesNotContain("ViewPage", ClientLog());
			// The command file is deleted even though the run was cancelled.
			Assert.False(File.Exists(path));
		}

		[Fact]
		public void SqlLoginDialogAsksAgainAfterWrongPassword()
		{
			Settings(bAsk: true);
			DALVOTOInterface info = new DALVOTOInterface(Cmd("View", "id=\"1\""));
			// Three answers in order: a wrong password, OK on the "login failed" message, then the
			// right password.
			using (Dialogs d = new Dialogs(Login("dalvoto", "wrong"), DialogResult.OK, Login("dalvoto", "dalvoto")))
			{
				// Reading DBPassword opens the SQL login form because DBAskForLogin is true. The
				// SQL server rejects the first password, so the form is asked for again.
				Assert.Equal("dalvoto", info.DBPassword);
				Assert.Equal(3, d.Shown.Count);
				Assert.StartsWith(EvvaTraResources.GetString("DBLoginFailed"), d.Shown[1]);
			}
		}

		[Theory]
		[InlineData("dalvoto", "Server=db; Database=lookup; User ID=dalvoto; Password=pw")]
		[InlineData("", "Server=db; Database=lookup; Integrated Security=SSPI")]
		public void NoSqlUserMeansWindowsAuthentication(string strUser, string strExpected)
		{
			Assert.Equal(strExpected, EvvaTraApp.GetConnectionString("db", "lookup", strUser, "pw"));
		}

		/// <summary>Each run ends in its message, and the command file is gone afterwards.</summary>
		[Theory]
		[InlineData("", "View", "", "Usage: EvvaTra")]
		[InlineData("/p:x|cmd", "View", "", "The pause value is not valid")]
		[InlineData("cmd", "Fax", "", "The requested action is not valid: Fax")]
		[InlineData("cmd", "View", "", "No repository document was found")]
		[InlineData("cmd", "View", "nosettings", "Settings file not found")]
		[InlineData("cmd", "View", "notable", "A database error occurred")]
		public void MainEndsInMessage(string strArgs, string strAction, string strSetup, string strMessage)
		{
			string path = Cmd(strAction, "id=\"1001\"");
			if (strSetup == "nosettings")
				File.Delete("settings.xml");
			if (strSetup == "notable")
				Settings(strDb: "none" + m_strDb);
			using (Dialogs d = new Dialogs(DialogResult.OK))
			{
				// Arguments are split on '|', and "cmd" is replaced by the command file's path; an
				// empty string means no arguments at all.
				EvvaTraApp.Main(strArgs.Length == 0 ? new string[0] : strArgs.Replace("cmd", path).Split('|'));
				// Exactly one message box must appear, answered with OK.
				Assert.StartsWith(strMessage, Assert.Single(d.Shown));
			}
			if (strArgs.Contains("cmd"))
				Assert.False(File.Exists(path));
		}

		[Theory]
		[InlineData("/p:750|a.xml", 750, false, "a.xml")]
		[InlineData("/L|a.xml|b.xml", 500, true, "b.xml")]
		public void ParseCommandsReadsSwitchesAndLastFile(string strArgs, int nPause, bool bForce, string strFile)
		{
			FieldInfo pause = typeof(EvvaTraApp).GetField("m_nPause", BindingFlags.NonPublic | BindingFlags.Static);
			// The second and third slots receive ParseCommands' out values: reflection writes them
			// back into the array.
			object[] args = { strArgs.Split('|'), null, null };
			Dialogs.Call(typeof(EvvaTraApp), "ParseCommands", args);
			Assert.Equal(new object[] { strFile, bForce, nPause }, new[] { args[1], args[2], pause.GetValue(null) });
			// m_nPause is static, so it is set back to 500, the value the second case expects when
			// no /p is given, so later tests are not affected.
			pause.SetValue(null, 500);
		}

		[Theory]
		[InlineData("a$$b", "a$b")]
		[InlineData("$foo$-x", "$foo$-x")]
		[InlineData("ab$cd", "ab$cd")]
		[InlineData("$hteid$ $id$", "42 $id$")]
		[InlineData("$APP$/$catid$/$dept$", "AP/INV/Sales")]
		[InlineData("$DataVendor$|$dataNone$", "ACME|$dataNone$")]
		[InlineData("$year$-$month$-$day$", "DATE")]
		public void TokensAreFilledIn(string strRaw, string strExpected)
		{
			// The command gives hteid 42, app AP, catid INV, dept Sales and the field dataVendor,
			// so each token in the cases above has a value to fill in.
			DALVOTOInterface info = new DALVOTOInterface(Cmd("Scan", "id=\"42\" app=\"AP\" catid=\"INV\" dept=\"Sales\"", "<Field name=\"dataVendor\" value=\"ACME\" />"));
			Assert.Equal(strExpected == "DATE" ? DateTime.Now.ToString("yyyy-MM-dd") : strExpected, Dialogs.Call(info, "FillInTokens", strRaw));
		}

		[Theory]
		[InlineData("catid=\"INV\"", "true", "Invoice 42")]
		[InlineData("", "true", "Doc 42")]
		[InlineData("catid=\"XYZ\"", "true", "Doc 42")]
		[InlineData("catid=\"XYZ\"", "false", null)]
		public void CategoryByCatidElseDefault(string strCatid, string strDefault, string strExpected)
		{
			// strDefault sets whether category DEF is the default. With "false" and an unknown
			// catid, no category matches and reading DocumentName throws.
			Settings(strDefault: strDefault);
			DALVOTOInterface info = new DALVOTOInterface(Cmd("Scan", "id=\"42\" " + strCatid));
			if (strExpected == null)
				Assert.Equal(EvvaTraResources.GetString("NoCategoryFound"), Assert.Throws<DALVOTOInterface.TemplateNotSetException>(() => info.DocumentName).Message);
			else
				Assert.Equal(strExpected, info.DocumentName);
		}

		[Theory]
		[InlineData("Client", "DEF", typeof(EvvaTraApp.CategoryNotConfiguredException))]
		[InlineData("Quick Fields", "INV", typeof(ArgumentException))]
		[InlineData("Other", "INV", typeof(DALVOTOInterface.DALVOTOScanTypeInvalidException))]
		public void ScanNeedsClientTypeAndConfiguredCategory(string strScan, string strCatid, Type exc)
		{
			Settings(strScan: strScan);
			// Category DEF has no folder and no volume, so a Client scan with it must fail as not
			// configured.
			EvvaTraApp app = LoggedIn(new EvvaTraApp(Cmd("Scan", "id=\"42\" app=\"AP\" catid=\"" + strCatid + "\""), false));
			Assert.IsType(exc, Record.Exception(() => app.ProcessCommand()));
		}

		[Fact]
		public void ScanWithTakenIdDeletesNewDocumentAgain()
		{
			AddRow("2002", "5");
			EvvaTraApp app = LoggedIn(new EvvaTraApp(Cmd("Scan", "id=\"2002\" app=\"AP\" catid=\"INV\""), false));
			// Lookup row 2002 already exists, so the insert hits the primary key. The SQL server
			// returns the failure as an error, which reaches the code as a SqlException.
			EvvaTraApp.TableInsertFailedException exc = Assert.Throws<EvvaTraApp.TableInsertFailedException>(() => app.ProcessCommand());
			Assert.Contains("2002", exc.Message);
			Assert.IsType<SqlException>(exc.InnerException);
			Assert.Null(RepoDoc("Invoice 2002"));
			Assert.DoesNotContain("ShowScanWindow", ClientLog());
		}

		[Fact]
		public void ScanWithoutScanRightCreatesNothing()
		{
			string repo = Path.Combine(m_strDir, "repo/Repo.xml");
			// Taking the scan right out of Repo.xml makes the scan stop before it creates a
			// document or a lookup row.
			File.WriteAllText(repo, File.ReadAllText(repo).Replace(" LFFeatureRight_Scan", ""));
			EvvaTraApp app = LoggedIn(new EvvaTraApp(Cmd("Scan", "id=\"2002\" app=\"AP\" catid=\"INV\""), false));
			Assert.Equal(EvvaTraResources.GetString("NoScanRight"), Assert.Throws<EvvaTraApp.ActionFailedException>(() => app.ProcessCommand()).Message);
			Assert.Null(RepoDoc("Invoice 2002"));
			Assert.Null(Sql("SELECT LFID FROM DALVOTOLookup WHERE HTEID = @p0", "2002"));
		}

		/// <summary>A bad value asks Yes/No: Yes clears the field, No stops the scan.</summary>
		[Theory]
		[InlineData("Vendor", "ABCDEFGHIJKLMNOPQRSTU", DialogResult.Yes, "")]
		[InlineData("Code", "ABCDE", DialogResult.No, null)]
		[InlineData("Amount", "4000000000", DialogResult.Yes, "")]
		[InlineData("Count", "65000", DialogResult.No, null)]
		[InlineData("Date", "someday", DialogResult.Yes, "")]
		[InlineData("Amount", "12x", DialogResult.No, null)]
		[InlineData("Count", "64999", DialogResult.None, "64999")]
		public void FieldChecksAskToClearOrStop(string strField, string strValue, DialogResult answer, string strExpected)
		{
			LFWScanner s = Scanner("admin");
			s.IndexCard = "Invoice";
			ListDictionary fields = new ListDictionary();
			fields.Add(strField, strValue);
			// The assertion at the end reads this same dictionary, so a cleared value must be
			// written back into it.
			s.AddIndexCardFields(fields);
			using (Dialogs d = answer == DialogResult.None ? new Dialogs() : new Dialogs(answer))
			{
				if (strExpected == null)
					Assert.Throws<EvvaTraApp.InvalidFieldValueException>(() => Dialogs.Call(s, "VerifyFields"));
				else
					Dialogs.Call(s, "VerifyFields");
				Assert.Equal(answer == DialogResult.None ? 0 : 1, d.Shown.Count);
			}
			if (strExpected != null)
				Assert.Equal(strExpected, fields[strField]);
		}

		/// <summary>Without a template, or without fields, nothing is checked or asked.</summary>
		[Theory]
		[InlineData(null, "Vendor")]
		[InlineData("Invoice", null)]
		public void FieldChecksNeedATemplateAndFields(string strTemplate, string strField)
		{
			LFWScanner s = Scanner("admin");
			s.IndexCard = strTemplate;
			if (strField != null)
				s.AddIndexCardField(strField, "ABCDEFGHIJKLMNOPQRSTU");
			using (Dialogs d = new Dialogs())
			{
				Dialogs.Call(s, "VerifyFields");
				Assert.Empty(d.Shown);
			}
		}

		/// <summary>Missing folders of the path are created; that needs the create folder right.</summary>
		[Theory]
		[InlineData("admin", @"Projects\Alpha\New\Sub", null)]
		[InlineData("viewer", @"Projects\Alpha", null)]
		[InlineData("viewer", @"Empty\New", "NoFolderCreateRight")]
		public void CheckFolderCreatesMissingFolders(string strUser, string strFolder, string strError)
		{
			LFWScanner s = Scanner(strUser);
			s.Folder = strFolder;
			if (strError == null)
				Assert.Equal("\\" + strFolder, ((ILFFolder)Dialogs.Call(s, "CheckFolder")).FullPath);
			else
				Assert.Equal(EvvaTraResources.GetString(strError), Assert.Throws<EvvaTraApp.ActionFailedException>(() => Dialogs.Call(s, "CheckFolder")).Message);
		}

		/// <summary>The client logs in only when closed or on another repository (name case ignored).</summary>
		[Theory]
		[InlineData(null, "SMDB", "LoadObneVio(True)|Login(Repo, localhost, admin, 2)")]
		[InlineData("Other", "Standalone", "Logout()|Login(Repo, localhost, admin, 1)")]
		[InlineData("REPO", "SMDB", null)]
		public void ClientLogsInOnlyWhenNeeded(string strOpenOn, string strType, string strCalls)
		{
			IImageEnable ie = new ImageEnableClass();
			if (strOpenOn != null)
			{
				// Opens the client on another repository, or on the same one with its name in a
				// different case; the log is then deleted, so only LFWLogin's calls are checked.
				ie.LoadObneVio(false);
				ie.Login(strOpenOn, "localhost", "admin", "admin", 2);
				File.Delete(Path.Combine(s_strClientDir, "client.log"));
			}
			EvvaTraApp.LFWLogin(ie, "Repo", "localhost", "admin", "admin", strType);
			if (strCalls == null)
				Assert.DoesNotContain("Login(", ClientLog());
			foreach (string strCall in (strCalls ?? "").Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries))
				Assert.Contains(strCall, ClientLog());
		}
	}
}
