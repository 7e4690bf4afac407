/*
 * Round-trips LFSettings through DALVOTOSettingsFile and checks where the file is written and
 * where it is looked for. Each test runs in a fresh temporary current directory, so a relative
 * settings.xml lands there. Tests that repoint the static s_strSettingsFile through Dialogs.Set
 * put it back to null afterwards, so later tests see the default lookup.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using ObneVio.EvvaTra.DALVOTOSettings;
using Xunit;

namespace ObneVio.Tests
{
	public class SettingsTests : IDisposable
	{
		private readonly string m_strOldDir = Environment.CurrentDirectory;
		private readonly string m_strDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

		public SettingsTests()
		{
			Directory.CreateDirectory(m_strDir);
			// Relative paths such as "settings.xml" now resolve inside the temporary folder.
			// Dispose restores the old directory, then deletes this one with its contents.
			Environment.CurrentDirectory = m_strDir;
		}

		public void Dispose()
		{
			Environment.CurrentDirectory = m_strOldDir;
			Directory.Delete(m_strDir, true);
		}

		private static string MachineFile(Environment.SpecialFolder folder)
		{
			return Path.Combine(Environment.GetFolderPath(folder), @"Lf/Integration Express-DALVOTO/settings.xml");
		}

		[Fact]
		public void SavedSettingsReadBackWithCategoriesAndFields()
		{
			LFSettings settings = new LFSettings();
			LFSettings.SettingsRow sr = settings.Settings.NewSettingsRow();
			sr.DatabaseName = "Repo";
			sr.DBAskForLogin = true;
			settings.Settings.AddSettingsRow(sr);
			LFSettings.CategoryRow cr = settings.Category.NewCategoryRow();
			cr.CategoryID = "INV";
			cr.IsDefault = false;
			// The category is tied to the settings row and the field to the category, so
			// GetCategoryRows and GetTemplateFieldsRows find them again after reading back.
			cr.SetParentRow(sr);
			settings.Category.AddCategoryRow(cr);
			LFSettings.TemplateFieldsRow tfr = settings.TemplateFields.NewTemplateFieldsRow();
			tfr.LFField = "Vendor";
			tfr.DALVOTOField = "$datavendor$";
			tfr.SetParentRow(cr);
			settings.TemplateFields.AddTemplateFieldsRow(tfr);
			// Points the save at settings.xml in the temporary current directory, where
			// GetSettings below finds it.
			Dialogs.Set(typeof(DALVOTOSettingsFile), "s_strSettingsFile", "settings.xml");
			DALVOTOSettingsFile.SaveSettings(settings);

			LFSettings read = DALVOTOSettingsFile.GetSettings();

			Assert.Equal("Repo", read.Settings[0].DatabaseName);
			Assert.True(read.Settings[0].DBAskForLogin);
			// DBServer was never set, so it reads back null. Template is unset too, so its typed
			// property throws StrongTypingException.
			Assert.True(read.Settings[0].IsDBServerNull());
			LFSettings.CategoryRow readCat = Assert.Single(read.Settings[0].GetCategoryRows());
			Assert.Equal("INV", readCat.CategoryID);
			Assert.Same(read.Settings[0], readCat.SettingsRow);
			Assert.Equal("$datavendor$", Assert.Single(readCat.GetTemplateFieldsRows()).DALVOTOField);
			Assert.Throws<System.Data.StrongTypingException>(() => readCat.Template);
		}

		[DllImport("libc")]
		private static extern int seteuid(int euid);

		/// <summary>
		/// A standard user (nobody) may not create the CommonApplicationData folder, so a first save
		/// goes to LocalApplicationData (a new folder in the temporary folder).
		/// </summary>
		[Fact]
		public void FirstSaveOfAStandardUserFallsBackToLocalApplicationData()
		{
			string strLocal = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
			// LocalApplicationData resolves through XDG_DATA_HOME, so the fallback lands in a new
			// temporary folder the test can inspect and delete.
			Environment.SetEnvironmentVariable("XDG_DATA_HOME", strLocal);
			Dialogs.Set(typeof(DALVOTOSettingsFile), "s_strSettingsFile", null);
			LFSettings settings = new LFSettings();
			settings.Settings.AddSettingsRow(settings.Settings.NewSettingsRow());
			// The save runs under the unprivileged effective user named in the summary. seteuid(0)
			// in the finally block returns to root, so the test must run as root.
			seteuid(65534);
			try
			{
				DALVOTOSettingsFile.SaveSettings(settings);
			}
			finally
			{
				seteuid(0);
				Environment.SetEnvironmentVariable("XDG_DATA_HOME", null);
				Dialogs.Set(typeof(DALVOTOSettingsFile), "s_strSettingsFile", null);
			}
			Assert.True(File.Exists(Path.Combine(strLocal, "Lf/Integration Express-DALVOTO/settings.xml")));
			Directory.Delete(strLocal, true);
		}

		[Fact]
		public void GetSettingsTakesTheFirstPlaceThatHoldsTheFile()
		{
			string strApp = MachineFile(Environment.SpecialFolder.ApplicationData);
			string strCommon = MachineFile(Environment.SpecialFolder.CommonApplicationData);
			// Two levels up from each settings.xml is the Lf folder. Any existing one is moved
			// aside to ".saved", so only files this test writes are found.
			string[] lfDirs = { Path.GetDirectoryName(Path.GetDirectoryName(strApp)), Path.GetDirectoryName(Path.GetDirectoryName(strCommon)) };
			foreach (string strDir in lfDirs)
				if (Directory.Exists(strDir))
					Directory.Move(strDir, strDir + ".saved");
			try
			{
				Assert.Throws<FileNotFoundException>(() => DALVOTOSettingsFile.GetSettings());
				// Search order, traced by the next asserts: the current-directory file is used
				// alone, a CommonApplicationData file wins over it, and an ApplicationData file
				// wins over both.
				File.WriteAllText("settings.xml", "<LFSettings><Settings><DatabaseName>Here</DatabaseName></Settings></LFSettings>");
				Assert.Equal("Here", DALVOTOSettingsFile.GetSettings().Settings[0].DatabaseName);
				Directory.CreateDirectory(Path.GetDirectoryName(strCommon));
				File.WriteAllText(strCommon, "<LFSettings><Settings><DatabaseName>Common</DatabaseName></Settings></LFSettings>");
				Assert.Equal("Common", DALVOTOSettingsFile.GetSettings().Settings[0].DatabaseName);
				Directory.CreateDirectory(Path.GetDirectoryName(strApp));
				File.WriteAllText(strApp, "<LFSettings><Settings><DatabaseName>User</DatabaseName></Settings></LFSettings>");
				Assert.Equal("User", DALVOTOSettingsFile.GetSettings().Settings[0].DatabaseName);
			}
			finally
			{
				// Deletes what the test created and moves any saved folder back, whether or not
				// the asserts passed.
				foreach (string strDir in lfDirs)
				{
					if (Directory.Exists(strDir))
						Directory.Delete(strDir, true);
					if (Directory.Exists(strDir + ".saved"))
						Directory.Move(strDir + ".saved", strDir);
				}
				Dialogs.Set(typeof(DALVOTOSettingsFile), "s_strSettingsFile", null);
			}
		}
	}
}
