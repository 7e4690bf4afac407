/*
 * Runs as a single-instance Windows Forms command-line program that reads a command file, carries
 * out one action (view, print, delete or scan) on a document in the imaging repository, and
 * reports errors in message boxes. Main holds a named mutex so that only one instance works at a
 * time. It parses the switches, builds an EvvaTra over a DALVOTOInterface loaded from the command
 * file, and calls ProcessCommand, which dispatches on the file's Action. View, Print and Delete
 * first map the external document ID to a repository entry ID through the DALVOTOLookup SQL table.
 * View and Print then drive the desktop client through IImageEnable after LFWLogin, while Delete
 * removes the entry over a direct repository connection and then deletes its lookup row. The pause
 * set by the /p switch is static state read by LFWLogin, and the command file is deleted when Main
 * ends.
 */
using System;
using System.Windows.Forms;
using System.Threading;
using System.IO;
using System.Security.Principal;
using System.Data;
using System.Data.SqlClient;
using LFSESSIONLib;
using LFIMAGEENABLE80Lib;
using LFSO83Lib;

namespace ObneVio.EvvaTra.EvvaTra
{
	/// <summary>
	/// Owns the DALVOTOInterface and the image-enable object for one run; Dispose releases only the
	/// DALVOTOInterface.
	/// </summary>
	internal class EvvaTra : IDisposable
	{
		/// <summary>
		/// Milliseconds that LFWLogin sleeps after a fresh login. It defaults to 500 and is
		/// replaced by a /p value; it is static so the static ParseCommands can set it before any
		/// instance exists.
		/// </summary>
		static private int			m_nPause = 500;
		/// <summary>
		/// System-wide mutex name. A second process opening the same name blocks in Main until the
		/// first one releases it.
		/// </summary>
		private const string		MUTEX_NAME = "ObneVio Integration Express-DALVOTO";
		/// <summary>
		/// Source of every setting the actions read (IDs, credentials, SQL server details, scan
		/// fields).
		/// </summary>
		private DALVOTOInterface		m_DALVOTOInfo = null;
		/// <summary>
		/// Desktop client automation object used by View and Print, and handed to LFWScanner for
		/// scans.
		/// </summary>
		private IImageEnable			m_ImageEnable = null;
		/// <summary>
		/// Guards Dispose so that m_DALVOTOInfo is disposed at most once, whether by Dispose or by
		/// the finalizer.
		/// </summary>
		private bool				m_bDisposed = false;

		#region EvvaTra-defined exceptions

		/***************Exceptions*********************/
		#region AdapterNotLicensedException
		internal class AdapterNotLicensedException : ApplicationException
		{
			public AdapterNotLicensedException() : base()
			{
			}

			public AdapterNotLicensedException(string szMessage) : base(szMessage)
			{
			}

			public AdapterNotLicensedException( string szMessage, Exception exc ) : base(szMessage,exc )
			{
			}

			/// <summary>
			/// Only this exception type also has the serialization constructor, which passes
			/// SerializationInfo and StreamingContext to the base.
			/// </summary>
			public AdapterNotLicensedException(System.Runtime.Serialization.SerializationInfo si, System.Runtime.Serialization.StreamingContext sc ) : base ( si,sc )
			{
			}
		}
		#endregion

		#region TextFieldTooLongException
		internal class TextFieldTooLongException : ApplicationException
		{
			public TextFieldTooLongException()
			{
			}

			public TextFieldTooLongException( string strMsg ) : base( strMsg )
			{
			}
		
			public TextFieldTooLongException( string strMsg, Exception innerException )
				: base( strMsg, innerException )
			{
			}
		}
		#endregion

		#region NumericFieldValueTooLargeException
		internal class NumericFieldValueTooLargeException : ApplicationException
		{
			public NumericFieldValueTooLargeException()
			{
			}

			public NumericFieldValueTooLargeException( string strMsg ) : base( strMsg )
			{
			}
		
			public NumericFieldValueTooLargeException( string strMsg, Exception innerException )
				: base( strMsg, innerException )
			{
			}
		}
		#endregion

		#region InvalidFieldValueException
		/// <summary>
		/// Main catches this type and shows nothing, so the run ends silently.
		/// </summary>
		internal class InvalidFieldValueException : ApplicationException
		{
			public InvalidFieldValueException()
			{
			}

			public InvalidFieldValueException( string strMsg ) : base( strMsg )
			{
			}
		
			public InvalidFieldValueException( string strMsg, Exception innerException )
				: base( strMsg, innerException )
			{
			}
		}
		#endregion

		#region EntryNotFoundException
		internal class EntryNotFoundException : ApplicationException
		{
			public EntryNotFoundException()
			{
			}

			public EntryNotFoundException( string strMsg ) : base( strMsg )
			{
			}
		
			public EntryNotFoundException( string strMsg, Exception innerException )
				: base( strMsg, innerException )
			{
			}
		}
		#endregion

		#region ActionFailedException
		/// <summary>
		/// Print and Delete raise this when the IXHTE feature or a right is missing; Main's general
		/// handler shows its Message.
		/// </summary>
		internal class ActionFailedException : ApplicationException
		{
			public ActionFailedException()
			{
			}

			public ActionFailedException( string strMsg ) : base( strMsg )
			{
			}
		
			public ActionFailedException( string strMsg, Exception innerException )
				: base( strMsg, innerException )
			{
			}
		}
		#endregion

		#region ClientNotOpenException
		/// <summary>
		/// LFWLogin raises this, wrapping the cause, when the desktop client cannot be loaded.
		/// </summary>
		internal class ClientNotOpenException : ApplicationException
		{
			public ClientNotOpenException()
			{
			}

			public ClientNotOpenException( string strMsg ) : base( strMsg )
			{
			}
		
			public ClientNotOpenException( string strMsg, Exception innerException )
				: base( strMsg, innerException )
			{
			}
		}
		#endregion

		#region ClientLoginFailedException
		/// <summary>
		/// LFWLogin raises this, wrapping the cause, when the client's Login call throws.
		/// </summary>
		internal class ClientLoginFailedException : ApplicationException
		{
			public ClientLoginFailedException()
			{
			}

			public ClientLoginFailedException( string strMsg ) : base( strMsg )
			{
			}
		
			public ClientLoginFailedException( string strMsg, Exception innerException )
				: base( strMsg, innerException )
			{
			}
		}
		#endregion

		#region BadPauseValueException
		/// <summary>
		/// ParseCommands wraps the conversion error of a /p value in this and throws it after all
		/// arguments are read.
		/// </summary>
		internal class BadPauseValueException : ApplicationException
		{
			public BadPauseValueException()
			{
			}

			public BadPauseValueException( string strMsg ) : base( strMsg )
			{
			}
		
			public BadPauseValueException( string strMsg, Exception innerException )
				: base( strMsg, innerException )
			{
			}
		}
		#endregion

		#region LFIDNotFoundException
		/// <summary>
		/// FindLFID throws this with no message when no lookup row matches; Main shows a fixed
		/// resource text instead.
		/// </summary>
		internal class LFIDNotFoundException : ApplicationException
		{
			public LFIDNotFoundException()
			{
			}

			public LFIDNotFoundException( string strMsg ) : base( strMsg )
			{
			}
		
			public LFIDNotFoundException( string strMsg, Exception innerException )
				: base( strMsg, innerException )
			{
			}
		}
		#endregion

		#region TableInsertFailedException
		/// <summary>
		/// Main's handler builds its text from both Message and InnerException.Message, so
		/// instances are expected to carry an inner exception.
		/// </summary>
		internal class TableInsertFailedException : ApplicationException
		{
			public TableInsertFailedException()
			{
			}

			public TableInsertFailedException( string strMsg ) : base( strMsg )
			{
			}
		
			public TableInsertFailedException( string strMsg, Exception innerException )
				: base( strMsg, innerException )
			{
			}
		}
		#endregion

		#region CategoryNotConfiguredException
		/// <summary>
		/// Scan throws this, with an empty message, when reading the scan settings raises a
		/// StrongTypingException; Main shows a resource text.
		/// </summary>
		internal class CategoryNotConfiguredException : ApplicationException
		{
			public CategoryNotConfiguredException()
			{
			}

			public CategoryNotConfiguredException( string strMsg ) : base( strMsg )
			{
			}
		
			public CategoryNotConfiguredException( string strMsg, Exception innerException )
				: base( strMsg, innerException )
			{
			}
		}
		#endregion
		#endregion

		/// <summary>
		/// Passes false so the finalizer never disposes m_DALVOTOInfo, which may already have been
		/// finalized.
		/// </summary>
		~EvvaTra()
		{
			Dispose(false);
		}

		/// <summary>
		/// Marks the instance as already disposed, so Dispose never touches the unset m_DALVOTOInfo.
		/// </summary>
		private EvvaTra()
		{
            m_bDisposed = true;
		}


		/// <summary>
		/// Loads the command file, then subscribes HandleVerifyLogin so that every VerifyLogin the
		/// interface raises gets the IXHTE server check.
		/// </summary>
		public EvvaTra(string szXMLFileName, bool bForceLogin)
		{

			m_DALVOTOInfo = new DALVOTOInterface(szXMLFileName);
			m_DALVOTOInfo.VerifyLogin += new DALVOTOInterface.VerifyLoginHandler(this.HandleVerifyLogin);
			
			// For Scan only, DALVOTOApp is read and the value discarded. Only the access matters here.
			if ( m_DALVOTOInfo.Action == DALVOTOInterface.DALVOTOAction.Scan )
			{
				_ = m_DALVOTOInfo.DALVOTOApp;
			}

			m_ImageEnable = new ImageEnableClass();
			// ForceLogin is assigned only after the Scan-only DALVOTOApp access above.
			m_DALVOTOInfo.ForceLogin = bForceLogin;

		}

		#region Main
		/// <summary>
		/// Single-threaded apartment, as used by Windows Forms dialogs and COM objects.
		/// </summary>
		[STAThread]
		public static void Main(string[] args)
		{
			Mutex	mutex = null;
			bool	bGotMutex = false;
			string	szXMLFileName = null;
			EvvaTra app = null;
			bool bForceLogin;
			
			try
			{
				bool bMutexWasCreated; 
				// With initiallyOwned true, a newly created mutex is owned at once; if another
				// process already created it, the constructor grants no ownership and the out flag
				// is false.
				mutex = new Mutex(true, MUTEX_NAME, out bMutexWasCreated);

				// The finally block releases the mutex only when this flag is set. WaitOne owns the
				// mutex even when it throws AbandonedMutexException.
				bGotMutex = true;

				// A second instance gets ownership only here, once the first instance releases the
				// mutex in its finally block.
				if ( ! bMutexWasCreated )
				{
					mutex.WaitOne(); // Wait until other instance finishes.
				}
				 
				// Running with no arguments shows the usage text through the general handler.
				if ( args.Length == 0 )
				{
					throw new ApplicationException(EvvaTraResources.GetString("ErrorUsage"));
				}

				ParseCommands(args, out szXMLFileName, out bForceLogin);

				app = new EvvaTra(szXMLFileName, bForceLogin);
				// Any exception from construction or the action is caught by the handlers below.
				app.ProcessCommand();
			}
			catch(LFIDNotFoundException)
			{
				// The exception carries no message, so a resource string is shown instead.
				MessageBox.Show(EvvaTraResources.GetString("LFIDNotFound"),
					EvvaTraResources.GetString("AppTitle"),
					MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			catch (TableInsertFailedException exc)
			{
				MessageBox.Show(exc.Message + System.Environment.NewLine +
								System.Environment.NewLine +
								exc.InnerException.Message,
								EvvaTraResources.GetString("AppTitle"),
								MessageBoxButtons.OK, MessageBoxIcon.Error);

			}
			catch (DALVOTOInterface.LoginCancelledException)
			{
				// Do nothing.
			}
			catch (InvalidFieldValueException)
			{
				// Do nothing.
			}
			catch(CategoryNotConfiguredException)
			{
				MessageBox.Show(EvvaTraResources.GetString("CategoryNotConfigured"),
					EvvaTraResources.GetString("AppTitle"),
				    MessageBoxButtons.OK, MessageBoxIcon.Error);
				 
			}
			catch (System.Data.SqlClient.SqlException exc)
			{
				// The SqlError resource is a format string whose {0} receives the SQL error text.
				string szMsg = string.Format(EvvaTraResources.GetString("SqlError"), exc.Message);
				MessageBox.Show(szMsg,
					            EvvaTraResources.GetString("AppTitle"),
					            MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			catch (Exception exc)
			{
				MessageBox.Show(exc.Message,
					EvvaTraResources.GetString("AppTitle"),
					MessageBoxButtons.OK, MessageBoxIcon.Error);
			} 
			finally
			{
				// Cleanup errors are shown but cannot skip the mutex release that follows.
				try
				{
					if (app != null)
						app.Dispose();

					EvvaTraResources.Release();

					// Because out parameters write through, a name stored by ParseCommands before
					// it threw is still seen here, so the command file is deleted after every run,
					// success or failure. An empty name (only switches given) skips the delete.
					if ( szXMLFileName != null && szXMLFileName.Length > 0 )
						File.Delete(szXMLFileName);
				}
				catch(Exception exc)
				{
					MessageBox.Show(exc.Message,
						EvvaTraResources.GetString("AppTitle"),
						MessageBoxButtons.OK, MessageBoxIcon.Error);
				} 
				
				// Released last, after cleanup, so a waiting instance never starts while this one
				// still holds its command file.
				if (bGotMutex && mutex != null)
					mutex.ReleaseMutex(); 
			}
		}
		#endregion

		#region ParseCommands
		/// <summary>
		/// Switches are matched on their first two characters, case-insensitively. Every argument
		/// must be at least two characters long, or Substring throws. A bad pause value is reported
		/// once every argument is read, so the command file is still known and deleted.
		/// </summary>
		private static void ParseCommands(string[] args, out string strXMLFileName, out bool bForceLogin)
		{
			bForceLogin = false;
			strXMLFileName = "";
			BadPauseValueException badPause = null;

			foreach ( string strParam in args )
			{
				string strPrefix = strParam.Substring(0, 2).ToLower();

				if (strPrefix == "/l") 
				{
					bForceLogin  = true;
				}
				else if (strPrefix == "/p")
				{
					// Skips the switch and one separator character, e.g. "/p:250" gives "250" and
					// sets m_nPause to 250.
					string szTemp = strParam.Substring(3);
					try
					{
						m_nPause = System.Convert.ToInt32(szTemp);
					}
					catch(Exception exc)
					{
						// A later bad /p overwrites an earlier one, so only the last failure is
						// reported.
						badPause = new BadPauseValueException(EvvaTraResources.GetString("BadPauseValue"), exc);
					}
				}
				else
				{
					// Every non-switch argument is taken as the command file; with several, the
					// last one wins.
					strXMLFileName = strParam;
				}
				

			}
			if (badPause != null)
				throw badPause;
		}
		#endregion

		#region ProcessCommand
		/// <summary>
		/// Actions outside the four handled values fall to default and do nothing.
		/// </summary>
		public void ProcessCommand()
		{
			switch(m_DALVOTOInfo.Action)
			{
				case DALVOTOInterface.DALVOTOAction.View:
					View();
					break;
				case DALVOTOInterface.DALVOTOAction.Print:
					Print();
					break;
				case DALVOTOInterface.DALVOTOAction.Delete:
					Delete();
					break;
				case DALVOTOInterface.DALVOTOAction.Scan:
					Scan();
					break;
				default:
					break;
			}
		}
		#endregion

		#region View
		/// <summary>
		/// Resolves the LFID before logging in, so a missing mapping fails before the client is
		/// loaded or switched.
		/// </summary>
		private void View()
		{
			string htedocid = m_DALVOTOInfo.DocumentID;
			int lfid = 0;

			try
			{
				lfid = FindLFID(htedocid);
			}
			catch (Exception exc)
			{
				throw exc;
			}
			
			// Makes sure the client is open and logged into the configured database before it is
			// asked to show a page.
			LFWLogin(m_ImageEnable, 
				m_DALVOTOInfo.Database,
				m_DALVOTOInfo.ServerName,
				m_DALVOTOInfo.User,
				m_DALVOTOInfo.Password,
				m_DALVOTOInfo.DatabaseType);

			m_ImageEnable.ViewPage(lfid, 1); // Just view the first page

		}
		#endregion

		#region Print
		/// <summary>
		/// Checks the server feature and the print right over its own repository connection,
		/// resolves the LFID, and ends that connection in the finally block before the client login
		/// and print.
		/// </summary>
		private void Print()
		{
			string htedocid = m_DALVOTOInfo.DocumentID;
			int lfid = 0;

			// If the adapter is licensed, Do the adapter works
				LFApplication m_app = new LFApplicationClass();
				LFDatabase m_db = (LFDatabase)m_app.ConnectToDatabase(
					m_DALVOTOInfo.Database,
					m_DALVOTOInfo.ServerName,
					m_DALVOTOInfo.User,
					m_DALVOTOInfo.Password );
                LFServer m_server = m_db.Server;
                // The connection is ended before throwing because the finally block below does not
                // cover this check.
                if ( m_server.HasFeature("IXHTE") == false )
                {
                    //5/31/2012 need to terminate if not have IXHTE feature right. This was not done in a previous
                    //version of the client.
                    m_db.CurrentConnection.Terminate();
                    throw new ActionFailedException("The specified server lacks the IXHTE license feature.");
                }
				LFConnection m_conn = m_db.CurrentConnection;
				try
				{
					// Checks a right of the connected user, not a right on the document itself.
					if ( m_conn.get_HasFeatureRight(Feature_Right.LFFeatureRight_PrintDocumentImages) == false)
					{
                        m_conn.Terminate();
                        // Don't have the right to print.
                        throw new ActionFailedException(EvvaTraResources.GetString("NoPrintRight"));
					}
					
					lfid = FindLFID(htedocid);
				}
				catch (Exception exc)
				{
					throw exc;
				}
				finally
				{
					m_conn.Terminate();
				}
			
			// Printing goes through the desktop client, so it needs the same login step as View.
			LFWLogin(m_ImageEnable, 
				m_DALVOTOInfo.Database,
				m_DALVOTOInfo.ServerName,
				m_DALVOTOInfo.User,
				m_DALVOTOInfo.Password,
				m_DALVOTOInfo.DatabaseType);

			m_ImageEnable.PrintDocument(lfid); // Print the document

			Thread.Sleep(1000);

		}
		#endregion

		#region Delete
		/// <summary>
		/// Checks, in order, the server feature, the user's delete feature right, the LFID mapping
		/// and the document's delete access right. It then deletes the entry, confirms in a message
		/// box and removes the lookup row; a failure at any step stops the later ones.
		/// </summary>
		private void Delete()
		{
			string htedocid = m_DALVOTOInfo.DocumentID;
			int lfid = 0;
			
			LFApplication app = new LFApplicationClass();
			LFDatabase db =  (LFDatabase)app.ConnectToDatabase(
				m_DALVOTOInfo.Database,
				m_DALVOTOInfo.ServerName,
				m_DALVOTOInfo.User,
				m_DALVOTOInfo.Password );
            LFServer server = db.Server;
            if ( server.HasFeature("IXHTE") == false )
            {
                //5/31/2012 need to terminate if not have IXHTE feature right. This was not done in a previous
                //version of the client.
                db.CurrentConnection.Terminate();
                throw new ActionFailedException("The specified server lacks the IXHTE license feature.");
            }
			// Every path after this point ends the connection in the finally block.
			LFConnection conn = db.CurrentConnection;
			try
			{
				if ( conn.get_HasFeatureRight(Feature_Right.LFFeatureRight_DeleteReturnToCabinet) == false)
				{
					// Don't have the right to delete.
					throw new ActionFailedException(EvvaTraResources.GetString("NoDeleteFeatureRight"));
				}

				lfid = FindLFID(htedocid);

				// The entry found for the LFID is cast to a document so that its effective rights
				// and Delete are available.
				ILFDocument doc = (ILFDocument) db.GetEntryByID(lfid);

				if(doc.EffectiveRights.get_HasRight(Access_Right.LFPermission_DeleteDocument) == false)
				{
					throw new ActionFailedException(EvvaTraResources.GetString("NoDeleteAccessRight"));
				}

				// Delete the actual document
				doc.Delete();

				string szText = string.Format(EvvaTraResources.GetString("DocumentDeleted"), htedocid); 
				MessageBox.Show(szText, 
				         EvvaTraResources.GetString("AppTitle"),
						 MessageBoxButtons.OK, MessageBoxIcon.Information );
				
				// Runs only after the repository delete and the message box; if it fails, the
				// entry is already gone while its mapping row stays, and the error reaches Main.
				DeleteDocument(htedocid);
			
			}
			catch (Exception exc)
			{
				throw exc;
			}
			finally
			{
				conn.Terminate();
			}			
		}
		#endregion

		#region Scan
		/// <summary>
		/// Sends every connection, index and SQL setting to a scanner object and then starts it.
		/// </summary>
		private void Scan()
		{
			string htedocid = m_DALVOTOInfo.DocumentID;
			ILFScanner iScanner;
		
			// Only the Client scan type is supported; any other type throws before a scanner is set
			// up.
			if ( m_DALVOTOInfo.ScanType == DALVOTOInterface.DALVOTOScanType.Client )
			{
				// The scanner drives scanning through the same image-enable object that View and
				// Print use.
				iScanner = new LFWScanner(m_ImageEnable);
			}
			else
			{
				throw new ArgumentException(EvvaTraResources.GetString("ErrorScanType"));
			}

			// Reading an unset column of a typed DataSet raises StrongTypingException; here that
			// means the category's settings are incomplete.
			try
			{
				iScanner.ServerName = m_DALVOTOInfo.ServerName;
				iScanner.Database = m_DALVOTOInfo.Database;
				iScanner.User = m_DALVOTOInfo.User;
				iScanner.Password = m_DALVOTOInfo.Password;

				iScanner.IndexCard = m_DALVOTOInfo.IndexCard;
				iScanner.Volume = m_DALVOTOInfo.Volume;
				iScanner.HTEID = htedocid;
				iScanner.Folder = m_DALVOTOInfo.Folder;
				iScanner.DatabaseType = m_DALVOTOInfo.DatabaseType;

				iScanner.DBServer = m_DALVOTOInfo.DBServer;
				iScanner.DBDatabase = m_DALVOTOInfo.DBDatabase;
				iScanner.DBUserName = m_DALVOTOInfo.DBUser;
				iScanner.DBPassword = m_DALVOTOInfo.DBPassword;
				iScanner.DocumentName = m_DALVOTOInfo.DocumentName;
				// Passes the index card field values for the new document to the scanner.
				iScanner.AddIndexCardFields(m_DALVOTOInfo.IndexCardFields);
			}
			catch(System.Data.StrongTypingException exc)
			{
				throw new CategoryNotConfiguredException("", exc);
			}

			// Runs outside the try, so a StrongTypingException raised here is not turned into
			// CategoryNotConfiguredException.
			iScanner.Process();
		}
		#endregion

		#region LFWLogin
		/// <summary>
		/// Logs in when the client is not open, when it is open without a database name, or when it
		/// is open on a different database (compared case-insensitively, after a logout). A client
		/// already on the same database is reused with no login and no pause.
		/// </summary>
		public static void LFWLogin(IImageEnable ie, string szDatabase, string szServerName, string szUser, string szPassword, string szDatabaseType)
		{
			bool bLogin = false;

			if ( ie.IsObneVioOpen() == false ) // No Client opened yet
			{
				try
				{
					ie.LoadObneVio(true);
					bLogin = true;
				}
				catch(Exception exc)
				{
					throw new ClientNotOpenException(EvvaTraResources.GetString("ClientNotOpen"), exc);
				}

			}
			else // Already open Client
			{
				string szDbName = ie.GetDatabaseName();

				if ( szDbName != null && szDbName.Length > 0 )
				{
					if (szDbName.Equals(szDatabase, System.StringComparison.OrdinalIgnoreCase) == false)
					{
						ie.Logout();
						bLogin = true;
					}
				}
				else
				{
					bLogin = true;
				}
			}

			if ( bLogin )
			{
                int nDatabaseType;
                // Only the exact, case-sensitive text "Standalone" maps to 1; any other value,
                // including null, maps to 2.
                if (szDatabaseType == "Standalone")
                {
                    nDatabaseType = 1;
                }
                else
                {
                    nDatabaseType = 2;
                }
				
				try
				{
                    ie.Login(szDatabase, szServerName, szUser, szPassword, nDatabaseType);
				}
				catch (Exception exc)
				{
					throw new ClientLoginFailedException(EvvaTraResources.GetString("ClientLoginFailed"), exc);
				}

				// Gives the client m_nPause milliseconds after a login before the caller sends its
				// next command.
				Thread.Sleep(m_nPause);
			}
		}
		#endregion

		#region HandleVerifyLogin
		/// <summary>
		/// Sets bVerify true only when a connection succeeds and the server reports IXHTE. A
		/// COMException sets it false, and exceptions of other types reach whatever raised the
		/// event.
		/// </summary>
		void HandleVerifyLogin(string strDatabaseName,
			string strUserName,
			string strPassword,
			string strServerName, 
			ref bool bVerify)
		{
			try
			{
				// To verify whether the server is licensed for IXHTE.  The adapter is not
				// like the hotfolder in that it allows the user to set up a server that is not licensed for IXHTE.
				// If the server is not licensed for IXHTE, adapter does not operate.
				// This check is only done when the adapter requires a login for querying the index card.
				LFApplication app = new LFApplicationClass();
				LFDatabase db =  (LFDatabase)app.ConnectToDatabase(
					strDatabaseName,
					strServerName,
					strUserName,
					strPassword );
                LFServer server = db.Server;
                if ( server.HasFeature("IXHTE") == false )
                {
                    //5/31/2012 need to terminate if not have IXHTE feature right. This was not done in a previous
                    //version of the client.
                    db.CurrentConnection.Terminate();
                    bVerify = false;
                    return;
                }
				LFConnection conn = db.CurrentConnection;
				// The connection was opened only for the check, so it is ended at once.
				conn.Terminate();
				
			}
			catch (System.Runtime.InteropServices.COMException)
			{
				bVerify = false;
				return;
			}

			bVerify = true;
		}
		#endregion

		#region ShowHelp
		internal static void ShowHelp(System.Windows.Forms.Control parent, string topic)
		{
			// The help file is located under the DALVOTO plugin folder.
			string path = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
			// The help file is expected in the same folder as the running executable.
			string filename =  Path.Combine(path, @"IntegrationExpressDALVOTO.chm");
  

			Help.ShowHelp(parent, filename, topic);
		}
		#endregion

		#region FindLFID
		/// <summary>
		/// Returns the repository entry ID stored for the external ID in DALVOTOLookup. The initial
		/// -1 is never returned, because no matching row throws LFIDNotFoundException.
		/// </summary>
		private int FindLFID(string strHTEID)
		{
			int nLFID = -1;
			SqlConnection sqlConnection = new SqlConnection();

			try
			{
				sqlConnection.ConnectionString = GetConnectionString(
					m_DALVOTOInfo.DBServer,
					m_DALVOTOInfo.DBDatabase,
					m_DALVOTOInfo.DBUser,
					m_DALVOTOInfo.DBPassword);

				sqlConnection.Open();

				string strQuery = "SELECT LFID FROM DALVOTOLookup WHERE HTEID = @HTEID";

				SqlCommand sqlCommand = new SqlCommand(strQuery);
				// A null ID is sent as an empty string, so the parameter always has a value.
				sqlCommand.Parameters.AddWithValue("@HTEID", strHTEID ?? "");
				sqlCommand.Connection = sqlConnection;

				SqlDataReader sqlDataReader = sqlCommand.ExecuteReader();
 
				// Only the first matching row is read; further rows for the same ID are ignored.
				if (sqlDataReader.HasRows) 
				{
					sqlDataReader.Read();

					// The LFID column is read with GetString, so it must hold text, e.g. "1234"
					// becomes 1234; a non-numeric value throws FormatException.
					nLFID = System.Convert.ToInt32(sqlDataReader.GetString(0));
				}
				else
				{
					throw new LFIDNotFoundException();
				}
			}
			catch (Exception)
			{
				throw;
			}
			finally
			{
				// Closes the connection on both success and failure, including the not-found
				// throw.
				if (sqlConnection.State != ConnectionState.Closed ) 
				{
					sqlConnection.Close();
				}
			}

			return nLFID;
		}
		#endregion

		#region GetConnectionString
		/// <summary>
		/// A non-empty user name selects SQL authentication. A null or empty one selects Windows
		/// authentication, e.g. ("srv","db","","") gives "Server=srv; Database=db; Integrated
		/// Security=SSPI".
		/// </summary>
		internal static string GetConnectionString(string strDBServer, string strDBDatabase, string strDBUserName, string strDBPassword)
		{
			string strConnection;

			if (strDBUserName != null && strDBUserName.Length > 0)
			{
				strConnection = String.Format ( "Server={0}; Database={1}; User ID={2}; Password={3}",  strDBServer, strDBDatabase, strDBUserName, strDBPassword);
			}
			else
			{
				strConnection = string.Format ( "Server={0}; Database={1}; Integrated Security=SSPI",  strDBServer, strDBDatabase); 
			}

			return strConnection;
		}
		#endregion

		#region DeleteDocument
		/// <summary>
		/// Removes every lookup row for the ID. The affected row count is ignored, so a missing row
		/// is not an error.
		/// </summary>
		private void DeleteDocument(string strHTEID)
		{
			SqlConnection sqlConnection = new SqlConnection();

			try
			{
				sqlConnection.ConnectionString = GetConnectionString(
					m_DALVOTOInfo.DBServer,
					m_DALVOTOInfo.DBDatabase,
					m_DALVOTOInfo.DBUser,
					m_DALVOTOInfo.DBPassword);

				sqlConnection.Open();

				string strQuery = "DELETE FROM DALVOTOLookup WHERE HTEID = @HTEID";

				SqlCommand sqlCommand = new SqlCommand(strQuery);
				sqlCommand.Parameters.AddWithValue("@HTEID", strHTEID ?? "");
				sqlCommand.Connection = sqlConnection;				
				sqlCommand.ExecuteNonQuery();
				
			}
			catch (Exception)
			{
				throw;
			}
			finally
			{
				if (sqlConnection.State != ConnectionState.Closed ) 
				{
					sqlConnection.Close();
				}
			}
		}
		#endregion

		#region Cleanup
		/// <summary>
		/// Suppresses finalization after disposing, since nothing is left for the finalizer to do.
		/// </summary>
		public void Dispose()
		{
			Dispose(true);

			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// With disposing false (finalizer), the managed DALVOTOInterface is left alone. The flag
		/// is set in both cases, so a later call does nothing.
		/// </summary>
		private void Dispose(bool disposing)
		{
			if(!m_bDisposed)
			{
				if(disposing)
				{
					m_DALVOTOInfo.Dispose();
				}
			}

			m_bDisposed = true;
		}
		#endregion
	}
}
