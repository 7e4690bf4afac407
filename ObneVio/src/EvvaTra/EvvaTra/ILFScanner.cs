using System;
using System.Collections;

namespace ObneVio.EvvaTra.EvvaTra
{
  /// <summary>
  /// Interface for LFScanner.  Allows user to provide
  /// their own implementation.
  /// </summary>
  interface ILFScanner
  {
    /// <summary>Database</summary>
    string Database {get;set;}
    /// <summary>User</summary>
    string User {get;set;}
    /// <summary>Password</summary>
    string Password { set;}
    /// <summary>Index card</summary>
    string IndexCard {get;set;}
    /// <summary>Volume</summary>
    string Volume {get;set;}
    /// <summary>DALVOTO ID</summary>
    string HTEID {get;set;}
    /// <summary>Server name</summary>
    string ServerName {get;set;}
    /// <summary>Folder to place entry</summary>
    string Folder {get;set;}
    /// <summary>Database type</summary>
    string DatabaseType {get;set;}
    /// <summary>Web Access Central Database server</summary>
    string DBServer {get;set;}
    /// <summary>Web Access Central Database name</summary>
    string DBDatabase {get;set;}
    /// <summary>Web Access Central User Name</summary>
    string DBUserName {get;set;}
    /// <summary>Web Access Central Password</summary>
    string DBPassword {get;set;}
    /// <summary>Flags whether to include date in the folder path</summary>
    bool FolderIncludeDate {get;set;}
    /// <summary>The name to use for the new document</summary>
    string DocumentName {get;set;}
		/// <summary>Set the table column and value for the new record in the table (for Web Access)</summary>
		void AddIndexCardField(string szField, string szValue);
		/// <summary>Set the table column and value collection for the new record in the table (for Web Access)</summary>
		void AddIndexCardFields(IDictionary dFields);
    /// <summary>Carry out the scan operation</summary>
    void Process();
  }
}
