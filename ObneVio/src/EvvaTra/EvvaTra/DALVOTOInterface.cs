using System;
using System.Collections;
using System.Collections.Specialized;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Xml;

using ObneVio.EvvaTra.DALVOTOSettings;

namespace ObneVio.EvvaTra.EvvaTra
{
    internal class DALVOTOInterface : IDisposable
    {
        /// <summary>
        /// Action holds the unrecognised action text taken from the request.
        /// </summary>
        internal sealed class DALVOTOActionInvalidException : ApplicationException
        {
            public DALVOTOActionInvalidException()
            {
                m_strAction = "";
            }

            public DALVOTOActionInvalidException(string szMessage) : base(szMessage)
            {
                m_strAction = "";
            }

            public DALVOTOActionInvalidException(string szMessage, Exception exc) : base(szMessage, exc)
            {
                m_strAction = "";
            }

            public DALVOTOActionInvalidException(System.Runtime.Serialization.SerializationInfo si, System.Runtime.Serialization.StreamingContext sc) : base(si, sc)
            {
                m_strAction = "";
            }

            public string Action
            {
                get { return m_strAction; }
                set { m_strAction = value; }
            }

            private string m_strAction;
        }

        /// <summary>
        /// ScanType holds the unrecognised scan type text taken from the settings.
        /// </summary>
        internal sealed class DALVOTOScanTypeInvalidException : ApplicationException
        {
            public DALVOTOScanTypeInvalidException()
            {
                m_strScanType = "";
            }

            public DALVOTOScanTypeInvalidException(string szMessage)
                : base(szMessage)
            {
                m_strScanType = "";
            }

            public DALVOTOScanTypeInvalidException(string szMessage, Exception exc)
                : base(szMessage, exc)
            {
                m_strScanType = "";
            }

            public DALVOTOScanTypeInvalidException(System.Runtime.Serialization.SerializationInfo si, System.Runtime.Serialization.StreamingContext sc)
                : base(si, sc)
            {
                m_strScanType = "";
            }

            public string ScanType
            {
                get { return m_strScanType; }
                set { m_strScanType = value; }
            }

            private string m_strScanType;
        }

        internal sealed class LoginCancelledException : ApplicationException
        {
            public LoginCancelledException()
            {
            }

            public LoginCancelledException(string szMessage)
                : base(szMessage)
            {
            }

            public LoginCancelledException(string szMessage, Exception exc)
                : base(szMessage, exc)
            {
            }

            public LoginCancelledException(System.Runtime.Serialization.SerializationInfo si, System.Runtime.Serialization.StreamingContext sc)
                : base(si, sc)
            {
            }
        }

        internal sealed class TemplateNotSetException : ApplicationException
        {
            public TemplateNotSetException()
            {
            }

            public TemplateNotSetException(string szMessage)
                : base(szMessage)
            {
            }

            public TemplateNotSetException(string szMessage, Exception exc)
                : base(szMessage, exc)
            {
            }

            public TemplateNotSetException(System.Runtime.Serialization.SerializationInfo si, System.Runtime.Serialization.StreamingContext sc)
                : base(si, sc)
            {
            }
        }

        internal sealed class TokenNotFoundException : ApplicationException
        {
            public TokenNotFoundException()
            {
            }

            public TokenNotFoundException(string szMessage)
                : base(szMessage)
            {
            }

            public TokenNotFoundException(string szMessage, Exception exc)
                : base(szMessage, exc)
            {
            }

            public TokenNotFoundException(System.Runtime.Serialization.SerializationInfo si, System.Runtime.Serialization.StreamingContext sc)
                : base(si, sc)
            {
            }
        }

        /// <summary>
        /// These are the possible actions that the calling application (DALVOTO) can request.
        /// </summary>
        public enum DALVOTOAction
        {
            View = 0,
            Print = 1,
            Delete = 2,
            Scan = 3,
        }

        /// <summary>
        /// These are the possible types of scanning that the DALVOTO can perform on behalf of the
        /// calling application.
        /// </summary>
        public enum DALVOTOScanType
        {
            Client = 0,
            QuickFields = 1,
        }

        /// <summary>
        /// Handlers check the given credentials and set bVerify to true to accept them.
        /// </summary>
        public delegate void VerifyLoginHandler(
            string strDatabaseName, string strUserName,
            string strPassword, string strServerName,
            ref bool bVerify);
        public event VerifyLoginHandler VerifyLogin;

        #region Constructors
        /// <summary>
        /// Marker stored in place of an empty user name, because an empty stored name is taken to
        /// mean that nothing was saved.
        /// </summary>
        private const string WA_USER_NAME = "<wa>";

        /// <summary>
        /// Default constructor, load settings from the SMServerConfiguration.xml file
        /// (stored in DALVOTO Settings data file).  This is used for the DALVOTO Config program.
        /// </summary>
        public DALVOTOInterface()
        {
            m_ndsCommand = null;
            m_Settings = new LFSettings();
            LoadSettings();
            Initialize();
            m_bForceLogin = false;
            m_Category = null;
            m_bGotLoginInfo = false;
            m_bDisposed = false;
        }

        ~DALVOTOInterface()
        {
            Dispose(false);
        }

        /// <summary>
        /// Reads the XML file that describes the requested action.
        /// </summary>
        public DALVOTOInterface(string szFileName)
        {
            m_ndsCommand = new NewDataSet();
            TextReader tr = new StreamReader(szFileName);
            XmlTextReader xtr = new XmlTextReader(tr);
            try
            {
                m_ndsCommand.ReadXml(xtr);
            }
            finally
            {
                xtr.Close();
            }

            LoadSettings();
            Initialize();
            m_bForceLogin = false;
            m_Category = null;
        }
        #endregion

        public void ReadXMLFile(string szFileName)
        {
            // Only the first load counts. A second call on an instance that already has command
            // data ignores the new file.
            if (m_ndsCommand == null)
            {
                m_ndsCommand = new NewDataSet();
                FileStream fs = new FileStream(szFileName, FileMode.Open);
                XmlTextReader xtr = new XmlTextReader(fs);
                try
                {
                    m_ndsCommand.ReadXml(xtr);
                }
                finally
                {
                    xtr.Close();
                }
            }
        }

        #region DALVOTO Settings
        // Load all the settings from the SMServerConfiguration.xml file.
        private void LoadSettings()
        {
            m_Settings = DALVOTOSettingsFile.GetSettings();
        }

        /// <summary>
        /// Initialize the user settings for ObneVio.
        /// </summary>
        private void Initialize()
        {
            // Login
            m_strUserName = "";
            m_strPassword = "";
        }
        #endregion

        #region Settings from the ObneVio Server
        /// <summary>
        /// Database we should log into on the ObneVio server.
        /// </summary>
        public string Database
        {
            get
            {
                // Only the first settings row is used for every server and database value.
                return m_Settings.Settings[0].DatabaseName;
            }
        }

        /// <summary>
        /// Get the server name to log into for ObneVio.
        /// </summary>
        public string ServerName
        {
            get
            {
                return m_Settings.Settings[0].ServerName;
            }
        }

        /// <summary>
        /// Get the database type (SMDB or Starter Kit).
        /// </summary>
        public string DatabaseType
        {
            get { return m_Settings.Settings[0].DatabaseType; }
        }

        /// <summary>
        /// Return the folder string that we should place the documents in.
        /// </summary>
        public string Folder
        {
            get
            {
                FindCategory();
                // The folder is cached only when it is non-empty. An empty expansion is recomputed
                // on every read.
                if (m_strFolder == null || m_strFolder.Length == 0)
                {
                    m_strFolder = FillInTokens(m_Category.Folder);
                }
                return m_strFolder;
            }
        }

        /// <summary>
        /// Return the user name.
        /// NOTE: if we don't do this yet, then show the login screen.
        /// </summary>
        public string User
        {
            get
            {
                VerifyUserNameAndPassword();
                return m_strUserName;
            }
        }

        /// <summary>
        /// Return the password.
        /// NOTE: if we don't do this yet, then show the login screen.
        /// </summary>
        public string Password
        {
            get
            {
                VerifyUserNameAndPassword();
                return m_strPassword;
            }
        }

        /// <summary>
        /// Should we force the login screen to come up?
        /// </summary>
        public bool ForceLogin
        {
            get { return m_bForceLogin; }
            set { m_bForceLogin = value; }
        }

        /// <summary>
        /// Get the current action that has been requested.
        /// </summary>
        public DALVOTOAction Action
        {
            get
            {
                // Only the first ImageData row and its first Action row are read. The comparison
                // is case-sensitive, so "view" is rejected.
                string strAction;
                NewDataSet.ImageDataRow idr = m_ndsCommand.ImageData[0];
                NewDataSet.ActionRow ar = idr.GetActionRows()[0];
                strAction = ar.Action_Column;
                if (strAction == "View")
                    return DALVOTOAction.View;
                else if (strAction == "Print")
                    return DALVOTOAction.Print;
                else if (strAction == "Delete")
                    return DALVOTOAction.Delete;
                else if (strAction == "Scan")
                    return DALVOTOAction.Scan;
                else
                {
                    // The raw text is carried on the exception so that callers can report what was
                    // received.
                    DALVOTOActionInvalidException htex = new DALVOTOActionInvalidException(EvvaTraResources.GetString("ErrorActionInvalid") + strAction);
                    htex.Action = strAction;
                    throw htex;
                }
            }
        }

        /// <summary>
        /// This really shouldn't be here, but we put it here anyway
        /// since it's needed to choose the right folder in ObneVio.
        /// </summary>
        public string DALVOTOApp
        {
            get
            {
                NewDataSet.ImageDataRow idr = m_ndsCommand.ImageData[0];
                NewDataSet.ImageRow ir = idr.GetImageRows()[0];
                return GetImageProperty(ir, "app");
            }
        }

        /// <summary>
        /// Return the DALVOTO's document ID that's specified in the XML file.
        /// </summary>
        public string DocumentID
        {
            get
            {
                NewDataSet.ImageDataRow idr = m_ndsCommand.ImageData[0];
                NewDataSet.ImageRow ir = idr.GetImageRows()[0];
                return ir.id;
            }
        }

        /// <summary>
        /// Get the type of scan being performed now.
        /// </summary>
        public DALVOTOScanType ScanType
        {
            get
            {
                string strSetting = m_Settings.Settings[0].ScanType;
                // The settings spell this value with a space ("Quick Fields"), unlike the enum
                // member.
                if (strSetting == "Client")
                    return DALVOTOScanType.Client;
                else if (strSetting == "Quick Fields")
                    return DALVOTOScanType.QuickFields;
                else
                {
                    DALVOTOScanTypeInvalidException htex = new DALVOTOScanTypeInvalidException(EvvaTraResources.GetString("ErrorScanTypeInvalid") + strSetting);
                    htex.ScanType = strSetting;
                    throw htex;
                }
            }
        }

        /// <summary>
        /// Get the index card name to use.  If this is null, then no template is set.
        /// </summary>
        public string IndexCard
        {
            get
            {
                FindCategory();
                // A null template means no index card. Callers get null rather than an exception.
                if (m_Category.IsTemplateNull())
                    return null;
                else
                    return m_Category.Template;
            }
        }

        /// <summary>
        /// Returns "" when the typed row raises StrongTypingException for the property. A null
        /// value also comes out as "" through DBNull.ToString().
        /// </summary>
        private string GetImageProperty(NewDataSet.ImageRow ir, string szProp)
        {
            try
            {
                return ir[szProp].ToString();
            }
            catch (StrongTypingException)
            {
                return "";
            }
        }

        /// <summary>
        /// Return a dictionary where the key is the name of the field on the ObneVio
        /// index card and the value is the value to put for that field.
        /// </summary>
        public IDictionary IndexCardFields
        {
            get
            {
                FindCategory();
                IDictionary dict = new ListDictionary();
                string strRaw, strCooked;
                // Template fields with an empty DALVOTOField are left out. ListDictionary keeps
                // row order and throws ArgumentException if two rows map to the same LFField.
                foreach (LFSettings.TemplateFieldsRow tfr in m_Category.GetTemplateFieldsRows())
                {
                    strRaw = tfr.DALVOTOField;
                    if (strRaw.Length > 0)
                    {
                        strCooked = FillInTokens(strRaw);
                        dict.Add(tfr.LFField, strCooked);
                    }
                }
                return dict;
            }
        }

        public string Volume
        {
            get
            {
                FindCategory();
                return m_Category.Volume;
            }
        }

        // Check the user name and password to see if they're correct.  If they're
        // not, then show the login screen, and force the user to enter information.
        private void VerifyUserNameAndPassword()
        {
            // Credentials are resolved at most once per instance, so changing ForceLogin after the
            // first User or Password read has no effect. If the dialog throws on cancel, the flag
            // stays false and the next read tries again.
            if (m_bGotLoginInfo == false)
            {
                LFSESSIONLib.ILoginInfo li = new LFSESSIONLib.LoginInfoClass();
                // An empty stored user name means nothing is remembered. That is why an
                // intentionally empty name is stored as WA_USER_NAME instead.
                if (m_bForceLogin || li.Username == null || li.Username.Length == 0)
                {
                    // No username or password registered with ObneVio.  Show the login screen.
                    ShowLoginScreen(li);
                }
                else
                {
                    bool bVerified = false;
                    string strRealUserName = li.Username;
                    // Maps the stored marker back to the empty user name that was actually
                    // entered.
                    if (strRealUserName == WA_USER_NAME)
                        m_strUserName = "";
                    else
                        m_strUserName = strRealUserName;
                    m_strPassword = SecureData.LFSecureData.Decrypt(li.Password);

                    // bVerified starts false, so a handler has to set it to true for the stored
                    // credentials to be accepted. Otherwise the login screen is shown.
                    if (VerifyLogin != null)
                        VerifyLogin(Database, m_strUserName, m_strPassword, ServerName, ref bVerified);
                    if (!bVerified)
                    {
                        // Login info is wrong.  Show the login screen.
                        ShowLoginScreen(li);
                    }
                }
                m_bGotLoginInfo = true;
            }
        }

        // Show the login screen and force the user to enter information.  Also, remember
        // that information if they've told us to do so.
        private void ShowLoginScreen(LFSESSIONLib.ILoginInfo li)
        {
            FormLoginInfo fli = new FormLoginInfo();
            fli.ServerName = ServerName;
            fli.Database = Database;
            // A forced login starts with "remember" unchecked, so the forced entry does not
            // replace the stored credentials unless the user chooses to.
            fli.RememberUserName = !m_bForceLogin;
            fli.InitDialog();
            if (fli.ShowDialog() == DialogResult.OK)
            {
                m_strUserName = fli.UserName;
                m_strPassword = fli.Password;
                if (fli.RememberUserName)
                {
                    // Remember the user name and password.
                    if (m_strUserName.Length > 0)
                        li.Username = m_strUserName;
                    else
                        li.Username = WA_USER_NAME;
                    li.Password = SecureData.LFSecureData.Encrypt(m_strPassword);
                }
                fli.Dispose();
            }
            else
            {
                // Cancelling aborts the whole requested action. The user name and password fields
                // keep whatever they held before.
                fli.Dispose();
                throw new LoginCancelledException(EvvaTraResources.GetString("ActionCancelled"));
            }
        }
        #endregion

        #region Settings from the DALVOTO's XML document.
        // Find the category we're going to use.  First, see if the DALVOTO's XML document
        // contains a category.  If so, then we search our category list for the one we
        // want.  If not, or if we couldn't find a matching one, then we use the default category.
        // If we can't find a default category, throw an exception.
        private void FindCategory()
        {
            // The category is chosen once per instance, so Folder, IndexCard, IndexCardFields,
            // Volume and DocumentName all use the same one.
            if (m_Category != null)
                return;

            NewDataSet.ImageDataRow idr = m_ndsCommand.ImageData[0];
            NewDataSet.ImageRow ir = idr.GetImageRows()[0];
            string strCatID = GetImageProperty(ir, "catid");
            // Only non-default categories are matched by ID. A default category whose ID equals
            // catid is reached only through the fallback below. A missing catid gives "", which
            // matches only a non-default category with an empty ID.
            foreach (LFSettings.CategoryRow cr in m_Settings.Settings[0].GetCategoryRows())
            {
                if (cr.CategoryID == strCatID && cr.IsDefault == false)
                {
                    m_Category = cr;
                    break;
                }
            }
            if (m_Category == null)
            {
                // Look for the default.
                foreach (LFSettings.CategoryRow cr in m_Settings.Settings[0].GetCategoryRows())
                {
                    // The first category that's set to be the default is the one we'll use.
                    if (cr.IsDefault == true)
                    {
                        m_Category = cr;
                        break;
                    }
                }
            }

            if (m_Category == null)
            {
                // The message is "no category", but the exception type is the one callers catch
                // for an absent template.
                throw new TemplateNotSetException(EvvaTraResources.GetString("NoCategoryFound"));
            }
        }
        #endregion

        #region Database Server settings
        public string DBServer
        {
            get { return m_Settings.Settings[0].DBServer; }
        }

        public string DBDatabase
        {
            get { return m_Settings.Settings[0].DBDatabase; }
        }

        public string DBUser
        {
            get
            {
                SetDBLogin();
                return m_strDBUserName;
            }
        }

        public string DBPassword
        {
            get
            {
                SetDBLogin();
                return m_strDBPassword;
            }
        }

        private void SetDBLogin()
        {
            // When asking is enabled, the dialog appears only while no user name is held. After
            // one successful entry, later DBUser or DBPassword reads reuse it.
            if (!m_Settings.Settings[0].IsDBAskForLoginNull() && m_Settings.Settings[0].DBAskForLogin == true)
            {
                if (m_strDBUserName == null || m_strDBUserName.Length == 0)
                    ShowDBLoginScreen();
            }
            else
            {
                // Null settings leave the fields as they were, which can be null.
                if (!m_Settings.Settings[0].IsDBUserNull())
                    m_strDBUserName = m_Settings.Settings[0].DBUser;
                if (!m_Settings.Settings[0].IsDBPasswordNull())
                    m_strDBPassword = SecureData.LFSecureData.Decrypt(m_Settings.Settings[0].DBPassword);
            }
        }

        private void ShowDBLoginScreen()
        {
            SqlConnection sqlConn = new SqlConnection();

            TorroVo.FormDatabaseLogin form = new TorroVo.FormDatabaseLogin();
            bool bHaveConnection = false;
            // Repeats until the credentials open a connection or the user cancels. Only
            // SqlException leads to another attempt; any other exception propagates.
            while (bHaveConnection == false)
            {
                if (form.ShowDialog() == DialogResult.OK)
                {
                    // The values are stored before the test, so they hold the last attempt even if
                    // it failed.
                    m_strDBUserName = form.UserName;
                    m_strDBPassword = form.Password;
                    SqlConnectionStringBuilder csb = new SqlConnectionStringBuilder();
                    // SqlConnectionStringBuilder does not accept null values, so missing settings
                    // become empty strings.
                    csb.DataSource = DBServer ?? "";
                    csb.InitialCatalog = DBDatabase ?? "";
                    csb.UserID = m_strDBUserName ?? "";
                    csb.Password = m_strDBPassword ?? "";
                    sqlConn.ConnectionString = csb.ConnectionString;
                    try
                    {
                        // The connection is opened only to test the credentials and is closed
                        // straight away.
                        sqlConn.Open();
                        sqlConn.Close();
                        bHaveConnection = true;
                    }
                    catch (SqlException sqlEx)
                    {
                        MessageBox.Show(
                            EvvaTraResources.GetString("DBLoginFailed") + sqlEx.Message,
                            EvvaTraResources.GetString("AppTitle"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning);
                        bHaveConnection = false;
                    }
                }
                else
                {
                    throw new LoginCancelledException(EvvaTraResources.GetString("ActionCancelled"));
                }
            }
        }
        #endregion

        #region Document Name
        /// <summary>
        /// This is the name to give to the electronic document in ObneVio.
        /// </summary>
        public string DocumentName
        {
            get
            {
                FindDocumentName();
                return m_strDocumentName;
            }
        }

        private void FindDocumentName()
        {
            // Same caching rule as Folder. When the category has no document name, the default
            // "$id$" is used, and the expansion leaves it as "$id$".
            if (m_strDocumentName == null || m_strDocumentName.Length == 0)
            {
                FindCategory();
                string strRawDocName;
                if (!m_Category.IsDocumentNameNull() && m_Category.DocumentName.Length > 0)
                    strRawDocName = m_Category.DocumentName;
                else
                    strRawDocName = "$id$";
                m_strDocumentName = FillInTokens(strRawDocName);
            }
        }
        #endregion

        #region Utility Functions (Token parsing, etc.)
        /// <summary>
        /// Expands $name$ tokens in a folder, document name or index value. "$$" yields one literal
        /// '$'. A token that cannot be resolved is kept as "$name$", and an unclosed token is kept
        /// as '$' plus its text. For example, "$foo$-x" stays "$foo$-x" when foo is neither an
        /// attribute nor a date token, and "ab$cd" stays "ab$cd". An empty input gives an empty
        /// result.
        /// </summary>
        private string FillInTokens(string strRaw)
        {
            char chLast = '\0';
            bool bToken = false;
            StringBuilder sbToken = new StringBuilder();
            StringBuilder sbCooked = new StringBuilder();

            foreach (char ch in strRaw.ToCharArray())
            {
                if (ch == '$')
                {
                    if (bToken==true)
                    {
                        // A '$' directly after the opening '$' means the token is empty, so "$$"
                        // produces a single '$' rather than a lookup of an empty name.
                        if (chLast == '$')
                        {
                            sbCooked.Append('$');
                        }
                        else
                        {
                            try
                            {
                                sbCooked.Append(GetTokenValue(sbToken.ToString()));
                            }
                            catch (TokenNotFoundException)
                            {
                                // An unknown token is put back with both delimiters so that a
                                // later consumer can still see or resolve it.
                                sbCooked.Append('$');
                                sbCooked.Append(sbToken);
                                sbCooked.Append('$');
                            }
                        }
                        sbToken = new StringBuilder();
                        bToken = false;
                    }
                    else
                    {
                        bToken = true;
                    }
                }
                else if (bToken==true)
                {
                    sbToken.Append(ch);
                }
                else
                {
                    sbCooked.Append(ch);
                }
                chLast = ch;
            }

            // The input ended inside a token, so the opening '$' and the collected text are
            // restored with no closing '$'.
            if (bToken==true)
            {
                sbCooked.Append('$');
                sbCooked.Append(sbToken);
            }

            return sbCooked.ToString();
        }

        /// <summary>
        /// Matching ignores case. Names that start with "data" and are longer than four characters
        /// are looked up in the field rows; all other names are looked up as attributes of the
        /// first image row. Date tokens apply only when neither lookup supplied a value, so an
        /// attribute named like a date token wins. Throws TokenNotFoundException when nothing
        /// matches.
        /// </summary>
        private string GetTokenValue(string strToken)
        {
            string strTokenNormalized = strToken.ToLower();
            string strValue = null;
            NewDataSet.ImageDataRow idr = m_ndsCommand.ImageData[0];

            if (strTokenNormalized.Length > 4 && strTokenNormalized.Substring(0,4)=="data")
            {
                foreach (NewDataSet.FieldRow fr in idr.GetFieldRows())
                {
                    if (fr.name.ToLower() == strTokenNormalized)
                    {
                        strValue = fr.value;
                        break;
                    }
                }
            }
            else
            {
                NewDataSet.ImageRow ir = idr.GetImageRows()[0];
                try
                {
                    // "hteid" is the way to get the request's own id attribute. "id" itself is
                    // never read here, so "$id$" (the default document name) comes back unchanged
                    // unless a date resource equals "id".
                    if (strTokenNormalized == "hteid")
                        strValue = ir["id"].ToString();

                    // Avoids overwriting strValue when strToken is id, since the attribute id will be returned in both cases;
                    // DALVOTO ID and LF ID, this since the LF ID is variable and has been defined previously.
                    else if (strTokenNormalized != "id")
                        strValue = ir[strTokenNormalized].ToString();
                }
                catch (ArgumentException)
                {
                }
            }

            if (strValue == null)
            {
                // The resource names are compared with the lowercased token, so they only match if
                // they are lowercase. Month and day are padded to two digits; March gives "03".
                // Values come from DateTime.Now at each expansion.
                if (strTokenNormalized == EvvaTraResources.GetString("TokenValueYear"))
                    strValue = DateTime.Now.Year.ToString();
                else if (strTokenNormalized == EvvaTraResources.GetString("TokenValueMonth"))
                    strValue = DateTime.Now.Month.ToString("D2");
                else if (strTokenNormalized == EvvaTraResources.GetString("TokenValueDay"))
                    strValue = DateTime.Now.Day.ToString("D2");
                else
                {
                    throw new TokenNotFoundException();
                }
            }

            return strValue;
        }
        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(bool disposing)
        {
            if (m_bDisposed == false)
            {
                // The data set is disposed only on an explicit Dispose. From the finalizer,
                // managed objects are not touched.
                if (disposing==true && m_ndsCommand != null)
                {
                    m_ndsCommand.Dispose();
                }
            }
            m_bDisposed = true;
        }

        private NewDataSet m_ndsCommand;
        private LFSettings m_Settings;      // Settings from the SMServerConfiguration
        private LFSettings.CategoryRow m_Category;
        private string m_strUserName;
        private string m_strPassword;
        private bool m_bForceLogin;
        private bool m_bGotLoginInfo;
        private string m_strDocumentName;
        private string m_strFolder;
        private string m_strDBUserName;
        private string m_strDBPassword;
        private bool m_bDisposed;
        #endregion
    }
}
