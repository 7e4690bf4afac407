/*
 * Serves as the shared base for scanners: callers set the connection, index-card and
 * lookup-database properties, add index-card fields, then call Process, which each subclass
 * supplies. Fields are kept in one dictionary that can be filled one at a time or swapped out
 * entirely. AddTableEntry lets a subclass insert a row pairing the current HTEID with an
 * identifier it supplies into DALVOTOLookup.
 */
using System;
using System.Data.SqlClient;
using System.Collections;
using ObneVio.EvvaTra.DALVOTOSettings;

namespace ObneVio.EvvaTra.EvvaTra
{
	internal abstract class LFScanner : ILFScanner
	{
		protected string m_strDatabase;
		protected string m_strUser;
		protected string m_strPassword;
		protected string m_strIndexCard;
		protected string m_strVolume;
		protected string m_strHTEID;
		protected string m_strServerName;
		protected string m_strFolder;
		protected string m_strDatabaseType;
		protected IDictionary m_dFields = new System.Collections.Specialized.ListDictionary();
		protected string m_strDBServer;
		protected string m_strDBDatabase;
		protected string m_strDBUserName;
		protected string m_strDBPassword;
		protected bool m_bFolderIncludeDate;
		protected string m_strDocumentName;


		public string Database
		{
			get
			{
				return m_strDatabase;
			}
			set
			{
				m_strDatabase = value;
			}
		}
		public string User
		{
			get
			{
				return m_strUser;
			}
			set
			{
				m_strUser = value;
			}
		}
		/// <summary>
		/// Write-only; subclasses read the stored value through the protected field.
		/// </summary>
		public string Password
		{
			set
			{
				m_strPassword = value;
			}
		}
		public string IndexCard
		{
			get
			{
				return m_strIndexCard;
			}
			set
			{
				m_strIndexCard = value;
			}
		}

		public string Volume
		{
			get
			{
				return m_strVolume;
			}
			set
			{
				m_strVolume = value;
			}
		}

		public string HTEID
		{
			get
			{
				return m_strHTEID;
			}
			set
			{
				m_strHTEID = value;
			}
		}

		public string ServerName
		{
			get
			{
				return m_strServerName;
			}
			set
			{
				m_strServerName = value;
			}
		}

		public string Folder
		{
			get
			{
				return m_strFolder;
			}
			set
			{
				m_strFolder = value;
			}
		}

		public string DatabaseType
		{
			get
			{
				return m_strDatabaseType;
			}
			set
			{
				m_strDatabaseType = value; 
			}
		}



		public void AddIndexCardField(string szFieldName, string szValue)
		{
			// Covers the case where AddIndexCardFields was given null, so single adds still work
			// afterwards.
			if( m_dFields == null )
				m_dFields = new System.Collections.Specialized.ListDictionary();
			// ListDictionary.Add throws ArgumentException on a field name already present and
			// ArgumentNullException on a null name.
			m_dFields.Add( szFieldName, szValue );
		}

		public void AddIndexCardFields( IDictionary dFields )
		{
			// Keeps the caller's dictionary itself, not a copy, so fields added earlier are
			// dropped and later AddIndexCardField calls write into the caller's object.
			m_dFields = dFields;
		}


		public string DBServer
		{
			get
			{
				return m_strDBServer;
			}
			set
			{
				m_strDBServer = value;
			}
		}
		public string DBDatabase
		{
			get
			{
				return m_strDBDatabase;
			}
			set
			{
				m_strDBDatabase = value;
			}
		}
		public string DBUserName
		{
			get
			{
				return m_strDBUserName;
			}
			set
			{
				m_strDBUserName = value;
			}
		}
		public string DBPassword
		{
			get
			{
				return m_strDBPassword;
			}
			set
			{
				m_strDBPassword = value;
			}
		}
		public bool FolderIncludeDate
		{
			get { return m_bFolderIncludeDate;}set{m_bFolderIncludeDate = value;}
		}
		public string DocumentName
		{
			get
			{
				return this.m_strDocumentName;
			}
			set
			{
				this.m_strDocumentName = value;	
			}
		}

		protected void AddTableEntry( string strLFID )
		{
			SqlConnection myConnection = new SqlConnection();
			
			try
			{
				// Uses the DB* properties, which must be set before a subclass calls this.
				myConnection.ConnectionString = EvvaTra.GetConnectionString(m_strDBServer,m_strDBDatabase,m_strDBUserName,m_strDBPassword);
				myConnection.Open();
				// Positional insert: the table's columns must be exactly HTEID then LFID, in that
				// order.
				string szSQLInsert = "INSERT INTO DALVOTOLookup VALUES (@HTEID, @LFID)";
				SqlCommand myCommand = new SqlCommand(szSQLInsert);
				// Null values are stored as empty strings rather than database NULL.
				myCommand.Parameters.AddWithValue("@HTEID", m_strHTEID ?? string.Empty);
				myCommand.Parameters.AddWithValue("@LFID", strLFID ?? string.Empty);
				myCommand.Connection = myConnection;
				myCommand.ExecuteNonQuery();
			}
			catch (Exception)
			{
				// Errors reach the caller unchanged; only the finally block adds behaviour.
				throw; 
			}
			finally //to ensure we close the connection
			{
				// Runs on success and on failure, closing the connection only if it did not stay
				// closed, for example after a failed Open.
				if (myConnection.State != System.Data.ConnectionState.Closed)
					myConnection.Close();
			}

		}

		public abstract void Process();
	}
}
