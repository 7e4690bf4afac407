using System;
using System.Xml;
using System.IO;
using System.Security.Permissions;
using System.Security;

namespace ObneVio.EvvaTra.DALVOTOSettings
{
       public class DALVOTOSettingsFile
       {
              #region Private Properties
              /// <summary>
              /// This is a relative folder that gets combined with a special folder path, for
              /// example ApplicationData\Lf\Integration Express-DALVOTO\settings.xml.
              /// </summary>
              private const String SETTINGS_FOLDER = @"Lf\Integration Express-DALVOTO";

              private const String SETTINGS_FILE = @"settings.xml";

              private static string s_strSettingsFile;

              #endregion


              /// <summary>
              /// The private constructor means only the static members of this class are used.
              /// </summary>
              private DALVOTOSettingsFile()
              {
              }

              /// <summary>
              /// Get the settings xml file.
              /// Checks the ApplicationData folder first,
              /// then the CommonApplicationData folder,
              /// then the current working directory.
              /// </summary>
              public static LFSettings GetSettings()
              {
                     LFSettings settings = new LFSettings();
                     // The path is stored so that a later SaveSettings writes back to this same
                     // file. If no file is found, the exception leaves the stored path unchanged.
                     s_strSettingsFile = FindSettingsFile();

                     //Open the settings file as xml
                     TextReader tr = new StreamReader(s_strSettingsFile);
                     XmlTextReader xtr = new XmlTextReader(tr);
                     // Setting the resolver to null stops the reader from fetching external DTDs
                     // or entities that the settings file refers to.
                     xtr.XmlResolver = null;

                     //read the settings file
                     try
                     {
                            settings.ReadXml(xtr);
                     }
                     finally
                     {
                            // Closed even when ReadXml throws, so the file is not left locked.
                            xtr.Close();
                     }

                     return settings;
              } //end GetSettings

              /// <summary>
              /// Finds the settings xml file
              /// available for reading.
              /// </summary>
              private static string FindSettingsFile()
              {
                     string strSettingsFolder = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData);
                     strSettingsFolder = Path.Combine(strSettingsFolder, SETTINGS_FOLDER);
                     String strSettingsFile = Path.Combine(strSettingsFolder, SETTINGS_FILE);

                     // Check to see if the file exists
                     if (File.Exists(strSettingsFile))
                     {
                            return strSettingsFile;
                     }
                     else
                     {
                            //try the CommonApplicationData folder
                            strSettingsFolder = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData);
                            strSettingsFolder = Path.Combine(strSettingsFolder, SETTINGS_FOLDER);
                            strSettingsFile = Path.Combine(strSettingsFolder, SETTINGS_FILE);

                            // Check to see if the file exists
                            if (File.Exists(strSettingsFile))
                            {
                                   return strSettingsFile;
                            }

                            //try the current working directory
                            strSettingsFile = SETTINGS_FILE;
                            if (File.Exists(strSettingsFile))
                            {
                                   return strSettingsFile;
                            }

                            //if no file exists, thrown an exception -- the file must exist in order to run the integration
                            throw new FileNotFoundException("Settings file not found. Please run the Integration Express-DALVOTO Configuration Utility.", SETTINGS_FILE);
                     }
              } //end FindSettingsFile


              /// <summary>
              /// This should always save the settings file as a settings.xml xml format. It always will try to save to an
              /// ApplicationData folder.
              /// </summary>
              public static void SaveSettings(LFSettings UserSettings)
              {
                     // Only a save that runs before any GetSettings call picks a folder; once
                     // GetSettings has run, the save always goes back to the file that was read,
                     // whichever of the three folders it came from.
                     if (s_strSettingsFile == null || s_strSettingsFile.Length == 0)
                     {
                            //if the settings file hasn't been loaded, save to the ApplicationData folder

                            //need to ensure always writing to ProgramData -- if no permission to save there,
                            //give a warning until save folder is selected.

                            string strSettingsFolder;
                            strSettingsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData);
                            FileIOPermission writepermission = new FileIOPermission(FileIOPermissionAccess.Write, strSettingsFolder);

                            try
                            {
                                   // Demand throws SecurityException when the code access policy
                                   // denies write access to the folder, and CreateDirectory throws
                                   // UnauthorizedAccessException when the user may not write there;
                                   // either moves the save on to LocalApplicationData. Another
                                   // IOException from CreateDirectory is not caught here and leaves
                                   // the method.
                                   writepermission.Demand();

                                   strSettingsFolder = Path.Combine(strSettingsFolder, SETTINGS_FOLDER);
                                   Directory.CreateDirectory(strSettingsFolder);
                                   // The path is stored only after the directory exists. Later
                                   // saves reuse it and skip these checks.
                                   s_strSettingsFile = Path.Combine(strSettingsFolder, SETTINGS_FILE);
                            }
                            catch (Exception ex) when (ex is SecurityException || ex is UnauthorizedAccessException)
                            {
                                   //if we don't have permission to write to the CommonApplicationData folder
                                   //then try the LocalApplicationData folder. This handles the case where Vista
                                   // is running in UAC mode and we don't have permission to save in ProgramData
                                   strSettingsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData);
                                   FileIOPermission localWritePermission = new FileIOPermission(FileIOPermissionAccess.Write, strSettingsFolder);
                                   try
                                   {
                                          localWritePermission.Demand();

                                          strSettingsFolder = Path.Combine(strSettingsFolder, SETTINGS_FOLDER);
                                          Directory.CreateDirectory(strSettingsFolder);
                                          s_strSettingsFile = Path.Combine(strSettingsFolder, SETTINGS_FILE);
                                   }
                                   catch (Exception ex2) when (ex2 is SecurityException || ex2 is UnauthorizedAccessException)
                                   {
                                          //if we don't have permission to write to the LocalAppplicationData folder
                                          //save the settings file locally -- saves the execution folder

                                          s_strSettingsFile = SETTINGS_FILE;
                                   }
                            }
                     }

                     // WriteXml creates the file or overwrites an existing one at the chosen path.
                     UserSettings.WriteXml(s_strSettingsFile);
              } //end SaveSettings
       }
}
