using System;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;

using ObneVio.EvvaTra.DALVOTOSettings;

namespace ObneVio.EvvaTra.TorroVo
{
	/// <summary>
	/// Tests a SQL Server login and creates the DALVOTOLookup table in the chosen database when it does
	/// not exist yet.
	/// </summary>
	internal class DatabasePreparer
	{
		public DatabasePreparer()
		{
            m_bAskForLogin = true;
		}
        // The database name to use.
        public string Database
        {
            set { m_strDatabase = value; }
            get { return m_strDatabase; }
        }

        // The server name to use.
        public string Server
        {
            set { m_strServer = value; }
            get { return m_strServer; }
        }

        // The user name to use.
        public string UserName
        {
            set { m_strUserName = value; }
            get { return m_strUserName; }
        }

        // The password to use.
        public string Password
        {
            set { m_strPassword = value; }
        }

        // Specifies whether to ask for user login.
        public bool AskForLogin
        {
            set { m_bAskForLogin = value; }
            get { return m_bAskForLogin; }
        }

        /// <summary>
        /// Returns false only when the user cancels the login dialog. Connection and table errors
        /// are not caught here and reach the caller.
        /// </summary>
        public bool PrepareDatabase() 
        {
            SqlConnection connection = new SqlConnection();

            // Check whether to ask for login.  If so, show the login dialog.
            if (m_bAskForLogin)
            {
                bool bIsLoggedIn = false;

                // Keeps showing the login dialog after each failed attempt. The values the user
                // last entered are filled back in for the next try.
                while (!bIsLoggedIn)
                {
                    FormDatabaseLogin formLogin = new FormDatabaseLogin();
                    formLogin.UserName = m_strUserName;
                    formLogin.Password = m_strPassword;
                    formLogin.InitDialog();

                    if (formLogin.ShowDialog() == DialogResult.OK)
                    {
                        m_strUserName = formLogin.UserName;
                        m_strPassword = formLogin.Password;

                        SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder();
                        // Null fields become empty strings before they are set on the builder.
                        builder.DataSource = m_strServer ?? string.Empty;
                        builder.InitialCatalog = m_strDatabase ?? string.Empty;
                        builder.UserID = m_strUserName ?? string.Empty;
                        builder.Password = m_strPassword ?? string.Empty;
                        connection.ConnectionString = builder.ConnectionString;

                        // Test the connection
                        try
                        {
                            connection.Open();
                            bIsLoggedIn = true;
                        }
                        catch (SqlException exc)
                        {
                            MessageBox.Show(TorroVo.GetString("DBLoginFailed") + exc.Message, TorroVo.GetString("AppTitle"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            bIsLoggedIn = false;
                        }
                    }
                    else // user pressed Cancel
                        return false;
                }
            }
            else
            {
                // Test the connection
                SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder();
                builder.DataSource = m_strServer ?? string.Empty;
                builder.InitialCatalog = m_strDatabase ?? string.Empty;
                builder.IntegratedSecurity = true;
                connection.ConnectionString = builder.ConnectionString;
                // With AskForLogin false this uses Windows authentication. A failed open throws
                // straight out of the method and no dialog is shown.
                connection.Open();
            }

            try
            {
                SqlCommand sqlCmd = new SqlCommand("exec sp_tables 'DALVOTOLookup'", connection);
                SqlDataReader reader = sqlCmd.ExecuteReader();
                // sp_tables returns no rows when DALVOTOLookup is missing. The reader must be closed
                // before CreateDALVOTOTable runs on the same connection, because that command cannot
                // run while the reader is still open.
                if (!reader.HasRows)
                {
                    // Close the data reader if it's open
                    reader.Close();
                    CreateDALVOTOTable(connection);
                }

                // Close the data reader if it's open
                if (reader.IsClosed == false)
                    reader.Close();

                connection.Close();
            }
            catch (Exception)
            {
                // Closing the connection also closes the reader if it is still open.
                connection.Close();
                throw;
            }

            return true;
        } // PrepareDatabase()

        /// <summary>
        /// Both columns are fixed-width char(20), so shorter values are padded with spaces when
        /// stored.
        /// </summary>
        protected void CreateDALVOTOTable(SqlConnection connection)
        {
            // The SQL comand for creating the DALVOTOLookup table.
            string strSQL = "CREATE TABLE DALVOTOLookup (HTEID char(20) PRIMARY KEY, LFID char(20) NOT NULL)";

            SqlCommand sqlCommand = new SqlCommand(strSQL, connection);

            sqlCommand.ExecuteNonQuery();
        } // CreateDALVOTOTable()

        // Member variables.
        private string m_strDatabase;
        private string m_strServer;
        private string m_strUserName;
        private string m_strPassword;
        private bool m_bAskForLogin;
	} // class DatabasePreparer
} // namespace ObneVio.EvvaTra.TorroVo
