using System;
using System.Windows.Forms;
using System.Resources;

using ObneVio.EvvaTra.DALVOTOSettings;

namespace ObneVio.EvvaTra.TorroVo
{
	internal class TorroVo
	{
        // The default document name of a new category.
        internal const string DEFAULT_NAME = "$hteid$";

        // The resouce object used for getting strings from resource string table.
        private static ResourceManager s_rm = null;

        public TorroVo()
		{
		}

        [STAThread]
        static public void Main(string[] args)
        {
            try
            {
                TorroVo htec = new TorroVo();
                htec.Run();
            }
            catch (ApplicationException exc)
            {
                MessageBox.Show(exc.Message, GetString("AppTitle"), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            catch (Exception exc)
            {
                MessageBox.Show(exc.Message, GetString("AppTitle"), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                Release();
            }
        } // Main

        /// <summary>
        /// Opens the database login dialog and then the settings dialog. The settings are saved
        /// only when the user clicks OK on the settings dialog.
        /// </summary>
        private void Run()
        {
            // We want to permit only one instance of the configure program to be
            // running at any time.
            System.Diagnostics.Process[] procs = System.Diagnostics.Process.GetProcessesByName("torrovo");
            // The count includes this process, so a count above one means another copy is already
            // running. The lookup matches only processes named "torrovo".
            if (procs.Length > 1)
                throw new ApplicationException(GetString("AppAlreadyRunning"));

            // Open the login dialog.
            FormLoginDB fldb = new FormLoginDB();

            LFSettings UserSettings = LoadSettings();

			// NOTE: if the loaded settings hold a database name then we want to make
			// it available to the login dialog.
			if (UserSettings.Settings[0].IsDatabaseNameNull() == false)
			{
				fldb.Database = UserSettings.Settings[0].DatabaseName;
			}

            fldb.InitDialog();
			
            DialogResult dr = fldb.ShowDialog();

			if (dr == DialogResult.OK)
			{
				// Make sure that user selected the same database as the file we loaded.
				CheckDatabase(UserSettings, fldb.Database, fldb.ServerName, fldb.DatabaseType);

				// The user clicked on the ok button so open the settings dialog.
				FormSettings settings = new FormSettings();

				settings.Database = fldb.Database;
				settings.UserName = fldb.UserName;
				settings.Password = fldb.Password;
				settings.ServerName = fldb.ServerName;
                settings.UserSettings = UserSettings;
	            // The Apply button saves through SaveChanges while the dialog stays open. Because
	            // that call accepts the changes, a later Cancel can reject only the edits made
	            // after the last Apply.
	            settings.ApplyChanges += new FormSettings.ApplyHandler(SaveChanges);

                settings.InitDialog();
	            dr = settings.ShowDialog();

				if (dr == DialogResult.OK)
				{
					// Accept all the changes we got from the dialog.
		            UserSettings.AcceptChanges();
					DALVOTOSettingsFile.SaveSettings(UserSettings);
				}
				else
				{
					UserSettings.RejectChanges();
				}	
				settings.Dispose();
			}
		} // Run()

        /// <summary>
        /// If no settings file exists, this starts a new settings set with ScanType "Client" and
        /// adds a default category. If a file loads but has no default category, one is added.
        /// </summary>
        private LFSettings LoadSettings()
        {
            LFSettings UserSettings;
            LFSettings.SettingsRow row;
            bool defaultCategory;

            try
            {
                UserSettings = DALVOTOSettingsFile.GetSettings();

                // Verify that a default category exists, if not, add it.
                defaultCategory = false;
                // Assumes the file holds a Settings row. Any failure other than
                // FileNotFoundException passes up to Main.
                foreach (LFSettings.CategoryRow cat in UserSettings.Settings[0].GetCategoryRows())
                {
                    if (cat.IsDefault)
                    {
                        defaultCategory = true;
                        break;
                    }
                }

                if (defaultCategory == false)
	                CreateNewCategory(UserSettings, GetString("DefaultCategoryDisplay"), true);

            }
            catch (System.IO.FileNotFoundException)
            {
                // Initalize the settings table.
                UserSettings = new LFSettings();

                row = UserSettings.Settings.NewSettingsRow();
                row.ScanType = "Client";

                UserSettings.Settings.AddSettingsRow(row);			

 	            CreateNewCategory(UserSettings, GetString("DefaultCategoryDisplay"), true);
            }

            return UserSettings;
        } // LoadSettings()

		private void SaveChanges(LFSettings UserSettings)
		{
			// Skips the save when nothing has changed since the last accept.
			if (UserSettings.HasChanges())
			{
				UserSettings.AcceptChanges();
				DALVOTOSettingsFile.SaveSettings(UserSettings);
			}
		}

        private void CheckDatabase(LFSettings UserSettings, string szDatabase, string szServerName, string szDatabaseType)
        {
			LFSettings.SettingsRow setRow = UserSettings.Settings[0];

            // Runs when no database was stored yet or when a different one was picked.
            if (setRow.IsDatabaseNameNull() || setRow.DatabaseName != szDatabase)
            {
                // database has been changed, need to clear all the settings we have
				if (setRow.IsDatabaseNameNull() == false)
				{
					foreach (LFSettings.CategoryRow row in setRow.GetCategoryRows())
					{
						row.SetTemplateNull();
						foreach (LFSettings.TemplateFieldsRow tfr in row.GetTemplateFieldsRows())
						{
							tfr.Delete();	
						}
                        row.SetFolderNull();
                        row.SetVolumeNull();
					}
				}

                setRow.DatabaseName = szDatabase;
                setRow.ServerName = szServerName;
				setRow.DatabaseType = szDatabaseType;

                // Clear the database information
                setRow.SetDBServerNull();
                setRow.SetDBDatabaseNull();
                setRow.SetDBUserNull();
                setRow.SetDBPasswordNull();
                setRow.SetDBAskForLoginNull();
            }
        } // CheckDatabase

        // Returns the string in the resouce string table, identified by strStringName.
        public static string GetString(string strStringName)
        {
            // Load the resource string table if it has not been loaded yet.
            if (s_rm == null)
                s_rm = new ResourceManager("ObneVio.EvvaTra.TorroVo.TorroVo", System.Reflection.Assembly.GetExecutingAssembly());

            return s_rm.GetString(strStringName);
        }

        // Release all the resources used by the resource string table.
        public static void Release()
        {
            if (s_rm != null)
                s_rm.ReleaseAllResources();
        } // Release()

        /// <summary>
        /// The category is linked to the first Settings row, so that row must exist before this is
        /// called. The name doubles as CategoryID, so it must not repeat an existing category's ID.
        /// </summary>
        public static LFSettings.CategoryRow CreateNewCategory(LFSettings UserSettings, string strName, bool bIsDefault)
        {
	        // Create another category.
	        LFSettings.CategoryRow newCategory = UserSettings.Category.NewCategoryRow();
			newCategory.CategoryID = strName;
            newCategory.IsDefault = bIsDefault;
            newCategory.SetParentRow(UserSettings.Settings[0]);
	        UserSettings.Category.AddCategoryRow(newCategory);
            // Set the document name.
            newCategory.DocumentName = DEFAULT_NAME;

	        // Both separator strings are read here but neither value is used.
	        string fieldSep = GetString("FieldSeparator");
	        char[] diplaySeps = GetString("DisplayNameSeparator").ToCharArray();

	        return newCategory;
        } // CreateNewCategory()

        /// <summary>
        /// The help file is looked up beside the executable, not in the current working directory.
        /// </summary>
        internal static void ShowHelp(System.Windows.Forms.Control parent, string topic)
        {
            string dir = System.IO.Path.GetDirectoryName(Application.ExecutablePath);
            string path = System.IO.Path.Combine(dir, "IntegrationExpressDALVOTO.chm");
            System.Windows.Forms.Help.ShowHelp(parent, path, topic);
        }
	} // TorroVo
} // namespace ObneVio.EvvaTra.TorroVo
