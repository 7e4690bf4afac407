// Stand-in for LFSO83Lib, the repository server's SDK (a COM library that no registry serves).
// A small working repository: one XML file per repository in $LFSO83LIB_DIR (default
// ~/.local/share/LFSO83Lib); every change is written back to the file at once. Failures throw
// COMException, as the SDK does. Only the members the project calls are here.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Xml;

namespace LFSO83Lib
{
    public enum Feature_Right { LFFeatureRight_Scan = 1, LFFeatureRight_PrintDocumentImages = 2, LFFeatureRight_DeleteReturnToCabinet = 4 }
    public enum Access_Right { LFPermission_CreateFolder = 0x1000, LFPermission_CreateDocument = 0x2000, LFPermission_DeleteDocument = 0x4000 }
    public enum Field_Type { LFFT_ALPHA, LFFT_ALPHANUMERIC, LFFT_NUMERIC, LFFT_SMALLINT, LFFT_DATE }
    public enum Column_Type { LFCT_EntryID, LFCT_EntryName, LFCT_EntryAttributes, LFCT_EntryFlags, LFCT_EntryHasSubEntries, LFCT_EntryFolderColor }
    public enum Entry_Filter { LFTOCTypeFilter_Folder }

    public interface ILFCollection : IEnumerable { }
    internal class LFCollectionClass : ArrayList, ILFCollection { }

    public interface LFApplication
    {
        LFDatabase ConnectToDatabase(string database, string server, string user, string password);
        ILFCollection GetAllDatabases(bool refresh);
    }

    public class LFApplicationClass : LFApplication
    {
        public LFDatabase ConnectToDatabase(string database, string server, string user, string password)
        {
            foreach (LFDatabaseClass db in GetAllDatabases(true))
                if (Repo.Same(db.Name, database))
                {
                    if (!Repo.Same(db.R.GetAttribute("server"), server))
                        throw Repo.Err("Repository " + database + " is not on server " + server);
                    new LFConnectionClass { UserName = user, Password = password }.Connect(db);
                    return db;
                }
            throw Repo.Err("No repository " + database);
        }

        /// <summary>
        /// The refresh flag is ignored, and each call loads every file again. Each returned
        /// database object therefore holds its own copy of its file, so one object does not see
        /// changes saved through another that was already loaded. This differs from the SDK, whose
        /// objects all read the same server.
        /// </summary>
        public ILFCollection GetAllDatabases(bool refresh)
        {
            LFCollectionClass c = new LFCollectionClass();
            string dir = Environment.GetEnvironmentVariable("LFSO83LIB_DIR")
                ?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LFSO83Lib");
            if (Directory.Exists(dir))
                foreach (string f in Directory.GetFiles(dir, "*.xml"))
                    c.Add(new LFDatabaseClass(f));
            return c;
        }
    }

    internal static class Repo
    {
        internal static bool Same(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }
        internal static Exception Err(string msg) { return new COMException(msg); }
        internal static bool Has(XmlElement user, string list, object right)
        {
            return Array.IndexOf(user.GetAttribute(list).Split(' '), right.ToString()) >= 0;
        }
        internal static XmlElement Find(XmlElement parent, string kind, string name)
        {
            foreach (XmlElement x in parent.SelectNodes(kind))
                if (Same(x.GetAttribute("name"), name))
                    return x;
            return null;
        }
        internal static XmlElement Named(XmlElement parent, string kind, string name)
        {
            XmlElement x = Find(parent, kind, name);
            if (x == null)
                throw Err("No " + kind + " " + name);
            return x;
        }
    }

    public interface ILFDatabase
    {
        string Name { get; }
        LFServer Server { get; }
        LFConnection CurrentConnection { get; }
        LFSQLDatabase SQLDatabase { get; }
        ILFEntry GetEntryByID(int id);
        ILFEntry GetEntryByPath(string path);
        LFVolume GetVolumeByName(string name);
        LFTemplate GetTemplateByName(string name);
        ILFCollection GetAllTemplates();
        ILFCollection GetAllVolumes();
    }
    public interface LFDatabase : ILFDatabase { }

    public class LFDatabaseClass : LFDatabase
    {
        readonly string file;
        internal XmlDocument doc = new XmlDocument();
        internal XmlElement user;
        internal LFConnectionClass conn;

        internal LFDatabaseClass(string file)
        {
            this.file = file;
            doc.Load(file);
        }

        internal XmlElement R { get { return doc.DocumentElement; } }
        internal void Save() { doc.Save(file); }
        // The connected user; COMException once the connection is terminated.
        internal XmlElement Connected()
        {
            if (user == null)
                throw Repo.Err("Not connected to " + Name);
            return user;
        }

        public string Name { get { return R.GetAttribute("name"); } }
        public LFServer Server { get { return new LFServer(); } }
        public LFConnection CurrentConnection { get { return conn; } }
        public LFSQLDatabase SQLDatabase { get { return new LFSQLDatabase { DataSource = R.GetAttribute("dataSource") }; } }

        public ILFEntry GetEntryByID(int id)
        {
            Connected();
            XmlElement x = (XmlElement)R.SelectSingleNode("//*[@id='" + id + "']");
            if (x == null)
                throw Repo.Err("No entry " + id);
            return Wrap(x);
        }

        // A path from the root, '\' between names; empty names are skipped and a first name equal
        // to the repository's own stands for the root.
        public ILFEntry GetEntryByPath(string path)
        {
            Connected();
            XmlElement x = (XmlElement)R.SelectSingleNode("Folder");
            bool first = true;
            foreach (string n in path.Split('\\'))
            {
                if (n.Length == 0)
                    continue;
                if (!(first && Repo.Same(n, Name)))
                    x = Repo.Find(x, "*[@id]", n);
                if (x == null)
                    throw Repo.Err("No entry " + path);
                first = false;
            }
            return Wrap(x);
        }

        public LFVolume GetVolumeByName(string name)
        {
            return new LFVolumeClass { e = Repo.Named(R, "Volume", name) };
        }

        // No template for an empty or null name.
        public LFTemplate GetTemplateByName(string name)
        {
            if (string.IsNullOrEmpty(name))
                return null;
            return new LFTemplateClass { e = Repo.Named(R, "Template", name) };
        }

        public ILFCollection GetAllTemplates()
        {
            LFCollectionClass c = new LFCollectionClass();
            foreach (XmlElement x in R.SelectNodes("Template"))
                c.Add(new LFTemplateClass { e = x });
            return c;
        }

        public ILFCollection GetAllVolumes()
        {
            LFCollectionClass c = new LFCollectionClass();
            foreach (XmlElement x in R.SelectNodes("Volume"))
                c.Add(new LFVolumeClass { e = x });
            return c;
        }

        LFEntryClass Wrap(XmlElement x)
        {
            LFEntryClass w = x.Name == "Folder" ? new LFFolderClass() : x.Name == "Document" ? new LFDocumentClass() : new LFEntryClass();
            w.db = this;
            w.e = x;
            return w;
        }
    }

    public class LFSQLDatabase
    {
        public string DataSource { get; internal set; }
    }

    public interface ILFConnection
    {
        string UserName { get; set; }
        string Password { get; set; }
        LFDatabase Database { get; }
        void Connect(LFDatabase database);
        bool get_HasFeatureRight(Feature_Right right);
        void Terminate();
    }
    public interface LFConnection : ILFConnection { }

    public class LFConnectionClass : LFConnection
    {
        LFDatabaseClass db;
        public string UserName { get; set; }
        public string Password { get; set; }
        public LFDatabase Database { get { return db; } }

        public void Connect(LFDatabase database)
        {
            LFDatabaseClass d = (LFDatabaseClass)database;
            foreach (XmlElement u in d.R.SelectNodes("User"))
                if (Repo.Same(u.GetAttribute("name"), UserName) && u.GetAttribute("password") == Password)
                {
                    db = d;
                    d.user = u;
                    d.conn = this;
                    return;
                }
            throw Repo.Err("Login to " + d.Name + " failed for " + UserName);
        }

        public bool get_HasFeatureRight(Feature_Right right)
        {
            return Repo.Has(db.Connected(), "features", right);
        }

        public void Terminate()
        {
            if (db != null && db.conn == this)
                db.user = null;
        }
    }

    public interface ILFEntry
    {
        int ID { get; }
        string FullPath { get; }
        LFAccessRights EffectiveRights { get; }
    }

    // An entry of the repository file; a shortcut is one of these.
    public class LFEntryClass : ILFEntry
    {
        internal LFDatabaseClass db;
        internal XmlElement e;

        public int ID { get { return int.Parse(e.GetAttribute("id")); } }

        // '\' followed by the path from the root; '\' for the root.
        public string FullPath
        {
            get
            {
                string p = "";
                for (XmlElement x = e; x.ParentNode != db.R; x = (XmlElement)x.ParentNode)
                    p = "\\" + x.GetAttribute("name") + p;
                return p.Length == 0 ? "\\" : p;
            }
        }

        public LFAccessRights EffectiveRights { get { return new LFAccessRights { user = db.Connected() }; } }

        // Adds a new entry under parent; a taken name is renamed "name (2)"... when rename is set.
        internal void Make(string kind, string name, LFFolder parent, bool rename, Access_Right right)
        {
            LFEntryClass p = (LFEntryClass)parent;
            if (!p.EffectiveRights.get_HasRight(right))
                throw Repo.Err("Access denied: " + right);
            db = p.db;
            string n = name;
            for (int i = 2; Repo.Find(p.e, "*[@id]", n) != null; i++)
            {
                if (!rename)
                    throw Repo.Err("An entry named " + n + " already exists in " + p.FullPath);
                n = name + " (" + i + ")";
            }
            int id = int.Parse(db.R.GetAttribute("nextId"));
            db.R.SetAttribute("nextId", (id + 1).ToString());
            e = db.doc.CreateElement(kind);
            e.SetAttribute("id", id.ToString());
            e.SetAttribute("name", n);
            p.e.AppendChild(e);
        }
    }

    public class LFAccessRights
    {
        internal XmlElement user;
        public bool get_HasRight(Access_Right right) { return Repo.Has(user, "rights", right); }
    }

    public interface ILFFolder : ILFEntry
    {
        void Create(string name, LFFolder parent, bool autoRename);
        LFEntryListing GetEntryListing(LFEntryListingParams listingParams, int preload);
    }
    public interface LFFolder : ILFFolder { }

    public class LFFolderClass : LFEntryClass, LFFolder
    {
        public void Create(string name, LFFolder parent, bool autoRename)
        {
            Make("Folder", name, parent, autoRename, Access_Right.LFPermission_CreateFolder);
            db.Save();
        }

        // The subfolders (and, with IncludeShortcuts, the shortcuts), rows counted from 1.
        public LFEntryListing GetEntryListing(LFEntryListingParams listingParams, int preload)
        {
            db.Connected();
            LFEntryListing l = new LFEntryListing { p = listingParams };
            foreach (XmlElement x in e.SelectNodes(listingParams.IncludeShortcuts ? "Folder|Shortcut" : "Folder"))
                l.rows.Add(x);
            return l;
        }
    }

    public interface ILFDocument : ILFEntry
    {
        void Create(string name, LFFolder parent, LFVolume volume, bool autoRename);
        LFFieldData FieldData { get; }
        void Delete();
    }
    public interface LFDocument : ILFDocument { }

    public class LFDocumentClass : LFEntryClass, LFDocument
    {
        // In the given volume, else the first one.
        public void Create(string name, LFFolder parent, LFVolume volume, bool autoRename)
        {
            Make("Document", name, parent, autoRename, Access_Right.LFPermission_CreateDocument);
            e.SetAttribute("volume", volume != null ? volume.Name : ((XmlElement)db.R.SelectSingleNode("Volume")).GetAttribute("name"));
            db.Save();
        }

        public LFFieldData FieldData { get { return new LFFieldData(this); } }

        public void Delete()
        {
            if (!EffectiveRights.get_HasRight(Access_Right.LFPermission_DeleteDocument))
                throw Repo.Err("Access denied: delete " + FullPath);
            e.ParentNode.RemoveChild(e);
            db.Save();
        }
    }

    // A document's template and field values; Update writes them to the repository.
    public class LFFieldData
    {
        readonly LFDocumentClass d;
        readonly Dictionary<string, string> v = new Dictionary<string, string>();

        internal LFFieldData(LFDocumentClass d)
        {
            this.d = d;
            Template = d.db.GetTemplateByName(d.e.GetAttribute("template"));
            foreach (XmlElement x in d.e.SelectNodes("Value"))
                v[x.GetAttribute("name")] = x.InnerText;
        }

        public LFTemplate Template { get; set; }

        public void set_Field(string name, object value)
        {
            if (Template == null)
                throw Repo.Err("No template, no field " + name);
            v[Template.get_ItemByName(name).Name] = Convert.ToString(value);
        }

        public void Update()
        {
            d.e.SetAttribute("template", Template == null ? "" : Template.Name);
            foreach (XmlNode x in d.e.SelectNodes("Value"))
                d.e.RemoveChild(x);
            foreach (KeyValuePair<string, string> kv in v)
            {
                XmlElement x = d.db.doc.CreateElement("Value");
                x.SetAttribute("name", kv.Key);
                x.InnerText = kv.Value;
                d.e.AppendChild(x);
            }
            d.db.Save();
        }
    }

    public interface ILFVolume { string Name { get; } }
    public interface LFVolume : ILFVolume { }
    public class LFVolumeClass : LFVolume
    {
        internal XmlElement e;
        public string Name { get { return e.GetAttribute("name"); } }
    }

    public interface ILFTemplate
    {
        string Name { get; }
        int Count { get; }
        ILFTemplateField this[int index] { get; }
        ILFTemplateField get_ItemByName(string name);
    }
    public interface LFTemplate : ILFTemplate { }

    public class LFTemplateClass : LFTemplate
    {
        internal XmlElement e;
        public string Name { get { return e.GetAttribute("name"); } }
        public int Count { get { return e.SelectNodes("Field").Count; } }

        // Counted from 1.
        public ILFTemplateField this[int index]
        {
            get
            {
                XmlElement x = (XmlElement)e.SelectNodes("Field")[index - 1];
                if (x == null)
                    throw Repo.Err("No field " + index + " in " + Name);
                return new LFTemplateFieldClass { e = x };
            }
        }

        public ILFTemplateField get_ItemByName(string name)
        {
            return new LFTemplateFieldClass { e = Repo.Named(e, "Field", name) };
        }
    }

    public interface ILFTemplateField
    {
        string Name { get; }
        Field_Type Type { get; }
        int Size { get; }
    }

    public class LFTemplateFieldClass : ILFTemplateField
    {
        internal XmlElement e;
        public string Name { get { return e.GetAttribute("name"); } }
        public Field_Type Type { get { return (Field_Type)Enum.Parse(typeof(Field_Type), "LFFT_" + e.GetAttribute("type")); } }
        public int Size { get { return int.Parse("0" + e.GetAttribute("size")); } }
    }

    public class LFEntryListingParams
    {
        internal List<Column_Type> columns = new List<Column_Type>();
        public bool IncludeShortcuts { get; set; }
        public Entry_Filter TocTypeFilter { get; set; }
        public void AddStandardColumn(Column_Type column) { columns.Add(column); }
    }

    public class LFEntryListing : IDisposable
    {
        internal LFEntryListingParams p;
        internal List<XmlElement> rows = new List<XmlElement>();

        public int RowCount { get { return rows.Count; } }

        // Every row is already read from the file.
        public void PreloadData(int row, int count) { }

        // The entry ID is always there; other columns only when asked for.
        public object DatumByColType(int row, Column_Type column)
        {
            if (row < 1 || row > rows.Count || (column != Column_Type.LFCT_EntryID && !p.columns.Contains(column)))
                throw Repo.Err("No datum " + column + " in row " + row);
            XmlElement x = rows[row - 1];
            switch (column)
            {
                case Column_Type.LFCT_EntryID: return int.Parse(x.GetAttribute("id"));
                case Column_Type.LFCT_EntryName: return x.GetAttribute("name");
                case Column_Type.LFCT_EntryAttributes: return int.Parse("0" + x.GetAttribute("attributes"));
                case Column_Type.LFCT_EntryFlags: return x.Name == "Shortcut" ? (object)1 : DBNull.Value;
                case Column_Type.LFCT_EntryHasSubEntries: return x.SelectSingleNode("Folder") != null;
                default: return x.HasAttribute("color") ? (object)int.Parse(x.GetAttribute("color")) : DBNull.Value;
            }
        }

        public string DatumByColTypeAsString(int row, Column_Type column)
        {
            return Convert.ToString(DatumByColType(row, column));
        }

        public void Dispose() { rows.Clear(); }
    }
}
