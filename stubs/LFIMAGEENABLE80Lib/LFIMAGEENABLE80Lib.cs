// Stand-in for LFIMAGEENABLE80Lib, the automation interface of the repository's desktop client
// (a host program that no registry serves). It keeps the client's open / logged-in state in
// state.xml and appends every call with its arguments (never the password) as one line to
// client.log, both in $LFIMAGEENABLE80LIB_DIR (default ~/.local/share/LFIMAGEENABLE80Lib).
using System;
using System.IO;
using System.Xml;

namespace LFIMAGEENABLE80Lib
{
    public interface IImageEnable
    {
        bool IsObneVioOpen();
        void LoadObneVio(bool showWindow);
        void UnloadObneVio();
        string GetDatabaseName();
        void Login(string database, string server, string user, string password, int databaseType);
        void Logout();
        void ViewPage(int entryId, int page);
        void PrintDocument(int entryId);
        void ShowScanWindow(int entryId);
    }

    public class ImageEnableClass : IImageEnable
    {
        static readonly string Dir = Environment.GetEnvironmentVariable("LFIMAGEENABLE80LIB_DIR") ?? Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LFIMAGEENABLE80Lib");

        public bool IsObneVioOpen()
        {
            Log("IsObneVioOpen");
            return State().GetAttribute("open") == "true";
        }

        public void LoadObneVio(bool showWindow)
        {
            Log("LoadObneVio", showWindow);
            Save("open", "true");
        }

        public void UnloadObneVio()
        {
            Log("UnloadObneVio");
            Save("open", "false", "database", "");
        }

        public string GetDatabaseName()
        {
            Log("GetDatabaseName");
            return State().GetAttribute("database");
        }

        /// <summary>
        /// Any user and password are accepted once the client is open, and the database type is
        /// only logged. Only the database, server and user are stored, unlike the client, which
        /// refuses a login that fails.
        /// </summary>
        public void Login(string database, string server, string user, string password, int databaseType)
        {
            Log("Login", database, server, user, databaseType);
            Open();
            Save("database", database, "server", server, "user", user);
        }

        public void Logout()
        {
            Log("Logout");
            Save("database", "");
        }

        /// <summary>
        /// This checks only that the client is open and logged in, and PrintDocument and
        /// ShowScanWindow below do the same. Nothing is viewed, printed or scanned, unlike the
        /// client, which opens a page, prints or shows its scan window.
        /// </summary>
        public void ViewPage(int entryId, int page)
        {
            Log("ViewPage", entryId, page);
            LoggedIn();
        }

        public void PrintDocument(int entryId)
        {
            Log("PrintDocument", entryId);
            LoggedIn();
        }

        public void ShowScanWindow(int entryId)
        {
            Log("ShowScanWindow", entryId);
            LoggedIn();
        }

        static void Open()
        {
            if (State().GetAttribute("open") != "true")
                throw new InvalidOperationException("The client is not open");
        }

        static void LoggedIn()
        {
            Open();
            if (State().GetAttribute("database").Length == 0)
                throw new InvalidOperationException("The client is not logged in");
        }

        static void Log(string call, params object[] args)
        {
            Directory.CreateDirectory(Dir);
            File.AppendAllText(Path.Combine(Dir, "client.log"),
                DateTime.Now.ToString("s") + " " + call + "(" + string.Join(", ", args) + ")" + Environment.NewLine);
        }

        static XmlElement State()
        {
            XmlDocument doc = new XmlDocument();
            string f = Path.Combine(Dir, "state.xml");
            if (File.Exists(f))
                doc.Load(f);
            else
                doc.AppendChild(doc.CreateElement("Client"));
            return doc.DocumentElement;
        }

        // Sets name/value pairs in the state file.
        static void Save(params string[] pairs)
        {
            XmlElement s = State();
            for (int i = 0; i < pairs.Length; i += 2)
                s.SetAttribute(pairs[i], pairs[i + 1]);
            s.OwnerDocument.Save(Path.Combine(Dir, "state.xml"));
        }
    }
}
