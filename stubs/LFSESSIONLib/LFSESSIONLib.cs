// Stand-in for LFSESSIONLib, the desktop client's remembered login (a COM library that no
// registry serves). Username and Password are kept in $LFSESSIONLIB_FILE (default
// ~/.local/share/LFSESSIONLib/login.xml), so the next run reads back what was set.
using System;
using System.IO;
using System.Xml;

namespace LFSESSIONLib
{
    public interface ILoginInfo
    {
        string Username { get; set; }
        string Password { get; set; }
    }

    public class LoginInfoClass : ILoginInfo
    {
        static string File
        {
            get
            {
                return Environment.GetEnvironmentVariable("LFSESSIONLIB_FILE") ?? Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LFSESSIONLib", "login.xml");
            }
        }

        public string Username { get { return Get("Username"); } set { Set("Username", value); } }
        public string Password { get { return Get("Password"); } set { Set("Password", value); } }

        static XmlDocument Load()
        {
            XmlDocument doc = new XmlDocument();
            if (System.IO.File.Exists(File))
                doc.Load(File);
            else
                doc.AppendChild(doc.CreateElement("Login"));
            return doc;
        }

        static string Get(string name)
        {
            return Load().DocumentElement.GetAttribute(name);
        }

        static void Set(string name, string value)
        {
            XmlDocument doc = Load();
            doc.DocumentElement.SetAttribute(name, value);
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(File)));
            doc.Save(File);
        }
    }
}
