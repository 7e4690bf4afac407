/*
 * Creates a document in an ObneVio repository through the SDK and then opens the client's scan
 * window on it. Process connects with the inherited connection settings, checks the scan right,
 * validates the index-card field values with VerifyFields, and builds or finds the target folder
 * with CheckFolder and VerifyFolderExists. It then creates the document, writes its template
 * fields and records its ID with AddTableEntry. All of this uses m_lfdb, which is only set while
 * Process holds its connection, so those helpers must run inside Process.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;

using ObneVio.EvvaTra.EvvaTra;

namespace ObneVio.EvvaTra.EvvaTra
{
    /// <summary>
    /// Classe of Scanner that connects to a ObneVio Database
    /// using the ObneVio Automation SDK
    /// </summary>
    class LFWScanner : LFScanner
    {
        /// <summary>
        /// Bit values cast to Feature_Right or Access_Right and passed to the SDK's HasFeatureRight
        /// and HasRight checks.
        /// </summary>
        private const int FR_SCAN = 0x00000001;
        private const int AR_CREATE = 0x00000008;
        private const int AR_CREATE_DOCUMENT = 0x00002000;
        private const int AR_CREATE_FOLDER = 0x00001000;

        /// <summary>
        /// Upper bounds used by VerifyFields: a SMALLINT value of "65000" parses to 65000, which
        /// exceeds 64999 and raises NumericFieldValueTooLargeException. Only values above a bound
        /// are rejected.
        /// </summary>
        private const long MAX_LONGINT = 3999999999;
        private const long MAX_INT = 64999;

        /// <summary>
        /// Set by Process after connecting and reset to null in its finally block; CheckFolder,
        /// VerifyFolderExists and VerifyFields dereference it.
        /// </summary>
        private LFSO83Lib.LFDatabase m_lfdb = null;

        private LFIMAGEENABLE80Lib.IImageEnable m_ImageEnable ;

        /// <summary>
        /// Once a create-document or create-folder rights check passes, this stays true for the
        /// object's lifetime, so later checks in this and later Process calls are skipped.
        /// </summary>
        private bool m_bCanCreateFolders = false;

        #region Constructors

        /// <summary>
        /// Create a new LFWScanner object.
        /// </summary>
        public LFWScanner()
        {
          m_ImageEnable = new LFIMAGEENABLE80Lib.ImageEnableClass();
        }

        /// <summary>
        /// Create a new LFWScanner object.
        /// </summary>
        public LFWScanner(LFIMAGEENABLE80Lib.IImageEnable oNewImageEnable)
        {
          // A null argument falls back to a new ImageEnableClass, just as the parameterless
          // constructor does.
          if (oNewImageEnable != null)
          {
            m_ImageEnable = oNewImageEnable;
          }
          else
          {
            m_ImageEnable = new LFIMAGEENABLE80Lib.ImageEnableClass();
          }
        }

        #endregion

        /// <summary>
        /// Process scan request and write record to database table
        /// </summary>
        public override void Process()
        {
          // Records whether this call loaded the client, so that only then is it unloaded when
          // processing fails.
          bool bLFLoaded = false;
          int nLFID;

          if (!(m_ImageEnable.IsObneVioOpen()))
          {
            try
            {
              m_ImageEnable.LoadObneVio(false);
              bLFLoaded = true;
            }
            catch (Exception ec)
            {
              throw new EvvaTra.ClientNotOpenException(EvvaTraResources.GetString("ClientNotOpen"), ec);
            }
          }

          // Declared outside the try so the finally block can terminate whatever connection was
          // opened.
          LFSO83Lib.LFConnection lfc = null;

          try
          {
            LFSO83Lib.LFApplication lfa = new LFSO83Lib.LFApplicationClass();
            m_lfdb = lfa.ConnectToDatabase(m_strDatabase, m_strServerName, m_strUser, m_strPassword);
            lfc = m_lfdb.CurrentConnection;

            // if fail, return error to DALVOTOScan requesting lfScan
            if (!lfc.get_HasFeatureRight((LFSO83Lib.Feature_Right) FR_SCAN))
            {
              throw new EvvaTra.ActionFailedException(EvvaTraResources.GetString("NoScanRight"));
            }

            // verify field values
            VerifyFields();

            // verify folder exists, create if not
            LFSO83Lib.ILFFolder lff;
            // Must run after the connection is made and VerifyFields has run, because it creates
            // any missing folders in the connected database.
            lff = CheckFolder();

            // This rights check runs after CheckFolder, so a folder created during that walk can
            // set the flag and make this check be skipped.
            if (!m_bCanCreateFolders)
            {
              if (!lff.EffectiveRights.get_HasRight((LFSO83Lib.Access_Right) AR_CREATE_DOCUMENT))
              {
                throw new EvvaTra.ActionFailedException(EvvaTraResources.GetString("NoCreateDocumentRight"));
              }
              else
              {
                m_bCanCreateFolders = true;
              }
            }

            // With no document name supplied, the DALVOTO ID becomes the name, and it is kept in
            // the field for later calls.
            if (m_strDocumentName == null)
            {
              m_strDocumentName = m_strHTEID;
            }

            // create new entry in folder
            LFSO83Lib.LFVolume lfv = null;
            // A null volume is passed to Create when no Volume name is set.
            if (!string.IsNullOrEmpty(Volume))
              lfv = m_lfdb.GetVolumeByName(Volume);
            LFSO83Lib.ILFDocument lfd = new LFSO83Lib.LFDocumentClass();
            lfd.Create(m_strDocumentName, (LFSO83Lib.LFFolder)lff, lfv, true);
            nLFID = lfd.ID;

            // set field values for new entry
            if ((m_strIndexCard != null) && (m_strIndexCard.Length > 0))
            {
              LFSO83Lib.LFFieldData lffd = lfd.FieldData;
              // Assigns the template before any field values are written; VerifyFields has already
              // blanked every value the user chose to skip.
              lffd.Template = m_lfdb.GetTemplateByName(m_strIndexCard);

              foreach (System.Collections.DictionaryEntry de in m_dFields)
              {
                string strFieldName = (string) de.Key;
                string strFieldValue = (string) de.Value;

                lffd.set_Field(strFieldName, strFieldValue);
              }

              lffd.Update();
            }

            // write record to database
			      try
			      {
				      // The new document's numeric ID is recorded as a string.
				      AddTableEntry(nLFID.ToString());
			      }
			      catch (Exception ex)
			      {
                //if table insert failed, delete document
                lfd.Delete();
				        // The document is deleted first so that a failed insert leaves no entry
				        // without a table record; the original error becomes the inner exception.
				        string strMessage = string.Format(EvvaTraResources.GetString("TableInsertFailed"), m_strHTEID);
				        throw new EvvaTra.TableInsertFailedException(strMessage, ex);
			      }
          }
          catch (Exception)
          {
            // Rethrows unchanged after unloading the client, but only when this call loaded it.
            if (bLFLoaded)
            {
              m_ImageEnable.UnloadObneVio();
            }
            throw;
          }
          finally
          {
            // Runs on success and on failure, so the SDK connection is always closed and m_lfdb
            // cleared before the client login below.
            if (lfc != null)
              lfc.Terminate();
            m_lfdb = null;
          }

          // The client logs in with the same credentials, so the scan window opens on the document
          // just created.
          EvvaTra.LFWLogin(m_ImageEnable, m_strDatabase, m_strServerName, m_strUser, m_strPassword, m_strDatabaseType);

          // open scan window for created entry
          m_ImageEnable.ShowScanWindow(nLFID);
        }

        /// <summary>
        /// Check for existance of folder specified in folder name.
        /// Create folder structure if it does not exist
        /// @return folder to use for new entry
        /// 
        /// May need to create folder structure
        /// </summary>
        private LFSO83Lib.ILFFolder CheckFolder()
        {
          // Walks the backslash-separated Folder setting from the root: "A\B" verifies "A", then
          // "A\B", creating each level that is missing.
          string strPath = "";

          string[] strSubFolders = m_strFolder.Split('\\');
          foreach (string strSubFolder in strSubFolders)
          {
            strPath = VerifyFolderExists(strSubFolder, strPath);
          }

          if (m_bFolderIncludeDate) 
          {
            DateTime dt = DateTime.Today; //parameter always meant today's date not the date sent at time by dalvoto
            strPath = VerifyFolderExists(dt.Year.ToString(), strPath);
            // "D2" pads to two digits, so month 3 becomes folder "03".
            strPath = VerifyFolderExists(dt.Month.ToString("D2"), strPath);
            strPath = VerifyFolderExists(dt.Day.ToString("D2"), strPath);
          }

          // Each level now exists, so this lookup returns the deepest folder.
          return (LFSO83Lib.ILFFolder)m_lfdb.GetEntryByPath(strPath);
        }

        /// <summary>
        /// Verify that the specified folder exists, creates it if it doesn't
        /// </summary>
        /// <param name="strSubFolder"></param>
        /// <param name="strParentFolder"></param>
        /// <returns>full name to folder including parent folders</returns>
        private string VerifyFolderExists(string strSubFolder, string strParentFolder)
        {
          bool bExists = false;

          string strFolderPath;
          // An empty parent means a top-level folder, so no leading backslash is added.
          if (strParentFolder.Length == 0)
            strFolderPath = strSubFolder;
          else
            strFolderPath = strParentFolder + "\\" + strSubFolder;

          // Only COM and SEH errors from the lookup mean the folder is missing; any other
          // exception propagates to Process.
          try
          {
            LFSO83Lib.ILFFolder lff = (LFSO83Lib.ILFFolder)m_lfdb.GetEntryByPath(strFolderPath);
            bExists = true;
          }
          catch (System.Runtime.InteropServices.COMException)
          {
          }
          catch (System.Runtime.InteropServices.SEHException)
          {
          }

          if (!(bExists))
          {
            //need to create folder
            LFSO83Lib.LFFolder parent = (LFSO83Lib.LFFolder)m_lfdb.GetEntryByPath(strParentFolder);

            // The create-folder right is checked on the parent of the folder being created.
            if (!m_bCanCreateFolders)
            {
              if (!parent.EffectiveRights.get_HasRight((LFSO83Lib.Access_Right) AR_CREATE_FOLDER))
              {
                throw new EvvaTra.ActionFailedException(EvvaTraResources.GetString("NoFolderCreateRight"));
              }
              else
              {
                m_bCanCreateFolders = true;
              }
            }

            LFSO83Lib.LFFolder lffNew = new LFSO83Lib.LFFolderClass();
            // The new folder is named with the single segment, not the full path.
            lffNew.Create(strSubFolder, parent, false);
          }

          return strFolderPath;
        }

        /// <summary>
        /// Verify that all fields exist, are the right type, and valid length/type.
        /// If a field isn't valid, ask whether to continue; if so, the field 
        /// value is cleared, otherwise an exception is thrown.  
        /// </summary>
        private void VerifyFields()
        {
          // Without a template no field values are set, so there is nothing to verify.
          if ((m_strIndexCard == null) || (m_strIndexCard.Length == 0))
            return;

          // Names are collected here and cleared after the loop, so m_dFields is not changed while
          // it is being enumerated.
          System.Collections.IList lstFailedFields = new System.Collections.ArrayList();

          LFSO83Lib.ILFTemplate lft = m_lfdb.GetTemplateByName(m_strIndexCard);
          foreach (System.Collections.DictionaryEntry de in m_dFields)
          {
            int nFieldSize = 0; //used for text fields
            long lFieldValue = 0; //for numeric fields
            string strFieldName = (string) de.Key;
            string strFieldValue = (string) de.Value;
            LFSO83Lib.ILFTemplateField lftf = (LFSO83Lib.ILFTemplateField) lft.get_ItemByName(strFieldName);

            try
            {
              switch (lftf.Type)
              {
                case LFSO83Lib.Field_Type.LFFT_ALPHA:
                case LFSO83Lib.Field_Type.LFFT_ALPHANUMERIC:
                  nFieldSize = lftf.Size;

                  // Text longer than the template field's Size, for example 12 characters in a
                  // 10-character field, raises TextFieldTooLongException.
                  if (strFieldValue.Length > nFieldSize)
                  {
                    throw new EvvaTra.TextFieldTooLongException(
                      string.Format(EvvaTraResources.GetString("TextFieldTooLong"),
                      strFieldName, strFieldValue, nFieldSize));
                  }
                  break;

                case LFSO83Lib.Field_Type.LFFT_NUMERIC:
                  // Unparsable text such as "12a" makes Convert throw, which the catch reports
                  // through the generic InvalidFieldValue prompt.
                  lFieldValue = Convert.ToInt64(strFieldValue);

                  if (lFieldValue > MAX_LONGINT)
                  {
                    throw new EvvaTra.NumericFieldValueTooLargeException(
                      string.Format(EvvaTraResources.GetString("NumericValueTooLarge"),
                      strFieldName, lFieldValue, MAX_LONGINT));
                  }
                  break;

                case LFSO83Lib.Field_Type.LFFT_SMALLINT:
                  lFieldValue = Convert.ToInt64(strFieldValue);

                  if (lFieldValue > MAX_INT)
                  {
                    throw new EvvaTra.NumericFieldValueTooLargeException(
                      string.Format(EvvaTraResources.GetString("NumericValueTooLarge"),
                      strFieldName, lFieldValue, MAX_INT));
                  }
                  break;

                case LFSO83Lib.Field_Type.LFFT_DATE:
                  // Only tests that the text parses as a date; the result is discarded.
                  Convert.ToDateTime(strFieldValue);
                  break;
              }
            }
            catch (Exception ex)
            {
              // Length and size errors already carry a specific message, so only the continue
              // question is appended; any other failure gets the generic invalid-value message.
              if (ex is EvvaTra.TextFieldTooLongException || ex is EvvaTra.NumericFieldValueTooLargeException)
              {
                string strMsg = ex.Message + EvvaTraResources.GetString("TemplateContinueQuestion");
                if (MessageBox.Show(strMsg, EvvaTraResources.GetString("AppTitle"), 
                      MessageBoxButtons.YesNo, MessageBoxIcon.Warning) 
                      != DialogResult.Yes)
                {
                  throw new EvvaTra.InvalidFieldValueException(ex.Message, ex);
                }
              }
              else
              {
                string strMessage = string.Format(EvvaTraResources.GetString("InvalidFieldValue"),
                  strFieldName, strFieldValue);

                if (MessageBox.Show(strMessage, EvvaTraResources.GetString("AppTitle"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning) != DialogResult.Yes)
                {
                  strMessage = string.Format(EvvaTraResources.GetString("InvalidFieldValueException"),
                    strFieldName, strFieldValue);
                  throw new EvvaTra.InvalidFieldValueException(strMessage, ex);
                }
              }

              // Reached only when the user answers Yes, so the field is kept but cleared to an
              // empty string.
              lstFailedFields.Add(strFieldName);
            }
          }

          foreach (string strFailedField in lstFailedFields)
          {
            m_dFields[strFailedField] = "";
          }
        }
    }
}
