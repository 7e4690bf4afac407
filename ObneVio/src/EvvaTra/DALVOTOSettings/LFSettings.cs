/*
 * Holds repository login, database connection and per-category filing settings as three linked
 * tables, so the whole set can be read from or written to one XML document through the inherited
 * DataSet methods. The constructor builds the tables and then joins Settings to Category and
 * Category to TemplateFields through nested relations keyed on hidden int columns. Each table
 * makes its own typed row class through NewRowFromBuilder. Each typed row getter reads its column
 * through GetTyped. Rows reach their parents and children by relation name, so the two names set
 * in the constructor must match the lookups in the row classes.
 */
using System;
using System.Data;

namespace ObneVio.EvvaTra.DALVOTOSettings
{
       /// <summary>
       /// Typed DataSet behind settings.xml: Settings, its Category rows and their TemplateFields
       /// rows, written as one nested document. As in a generated typed DataSet, reading a typed
       /// property whose value is DBNull throws StrongTypingException.
       /// </summary>
       public class LFSettings : DataSet
       {
              private SettingsDataTable m_tableSettings;
              private CategoryDataTable m_tableCategory;
              private TemplateFieldsDataTable m_tableTemplateFields;

              public LFSettings()
              {
                     DataSetName = "LFSettings";
                     m_tableSettings = new SettingsDataTable();
                     m_tableCategory = new CategoryDataTable();
                     m_tableTemplateFields = new TemplateFieldsDataTable();
                     // The tables must be in Tables before the relations are added, because a
                     // relation added to this DataSet has to join columns of its own tables.
                     Tables.Add(m_tableSettings);
                     Tables.Add(m_tableCategory);
                     Tables.Add(m_tableTemplateFields);
                     // Nested makes WriteXml put each Category element inside its Settings
                     // element, and each TemplateFields element inside its Category. It also lets
                     // ReadXml fill the hidden key columns from that nesting. Adding the relation
                     // adds a foreign key constraint as well, so a child key that names no parent
                     // row is refused, while a DBNull child key is accepted.
                     Relations.Add(new DataRelation("Settings_Category", m_tableSettings.Columns["Settings_Id"], m_tableCategory.Columns["Settings_Id"]) { Nested = true });
                     Relations.Add(new DataRelation("Category_TemplateFields", m_tableCategory.Columns["Category_Id"], m_tableTemplateFields.Columns["Category_Id"]) { Nested = true });
              }

              public SettingsDataTable Settings { get { return m_tableSettings; } }

              public CategoryDataTable Category { get { return m_tableCategory; } }

              public TemplateFieldsDataTable TemplateFields { get { return m_tableTemplateFields; } }

              /// <summary>
              /// Adds the hidden key column that joins a table to its nested parent or children.
              /// </summary>
              private static void AddKeyColumn(DataTable table, string strName, bool bPrimary)
              {
                     // On the primary side (Settings_Id in Settings, Category_Id in Category) the
                     // key numbers rows itself. On the child side, the column of the same name is
                     // a plain int that takes the parent's value.
                     DataColumn col = table.Columns.Add(strName, typeof(int));
                     // Hidden mapping keeps the key out of the written XML; the nesting alone
                     // carries the link.
                     col.ColumnMapping = MappingType.Hidden;
                     if (bPrimary)
                     {
                            // With the default seed and step, the first row made by NewRow gets 0,
                            // the next gets 1, and so on. Unique rejects a second row with the
                            // same key, and AllowDBNull false keeps the parent side of each
                            // relation filled.
                            col.AutoIncrement = true;
                            col.AllowDBNull = false;
                            col.Unique = true;
                     }
              }

              /// <summary>
              /// Returns the raw column value for the caller to cast. The DBNull check comes first,
              /// so a typed read never yields null or a default false.
              /// </summary>
              private static object GetTyped(DataRow row, string strColumn)
              {
                     object value = row[strColumn];
                     if (value == DBNull.Value)
                            throw new StrongTypingException("The value for column '" + strColumn + "' in table '" + row.Table.TableName + "' is DBNull.", null);
                     return value;
              }

              /// <summary>
              /// Every column but the key is nullable, so a freshly made row holds DBNull in each
              /// setting until it is assigned.
              /// </summary>
              public class SettingsDataTable : DataTable
              {
                     public SettingsDataTable() : base()
                     {
                            TableName = "Settings";
                            AddKeyColumn(this, "Settings_Id", true);
                            foreach (string strName in new string[] { "DatabaseName", "ServerName", "DatabaseType", "ScanType", "DBServer", "DBDatabase", "DBUser", "DBPassword" })
                                   Columns.Add(strName, typeof(string));
                            Columns.Add("DBAskForLogin", typeof(bool));
                     }

                     public SettingsRow this[int index] { get { return (SettingsRow)Rows[index]; } }

                     /// <summary>
                     /// NewRow calls NewRowFromBuilder below, which is why the cast to SettingsRow
                     /// holds; it also assigns the next Settings_Id at once. The row stays detached
                     /// until AddSettingsRow.
                     /// </summary>
                     public SettingsRow NewSettingsRow() { return (SettingsRow)NewRow(); }

                     public void AddSettingsRow(SettingsRow row) { Rows.Add(row); }

                     protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new SettingsRow(builder); }

                     /// <summary>
                     /// Reports the row class that NewRowFromBuilder creates. The DataTable builds
                     /// the row arrays it returns with this type, which is what lets the typed row
                     /// methods cast GetChildRows results.
                     /// </summary>
                     protected override Type GetRowType() { return typeof(SettingsRow); }
              }

              public class CategoryDataTable : DataTable
              {
                     public CategoryDataTable() : base()
                     {
                            TableName = "Category";
                            AddKeyColumn(this, "Category_Id", true);
                            foreach (string strName in new string[] { "CategoryID", "CategoryName" })
                                   Columns.Add(strName, typeof(string));
                            Columns.Add("IsDefault", typeof(bool));
                            foreach (string strName in new string[] { "Template", "Folder", "Volume", "DocumentName" })
                                   Columns.Add(strName, typeof(string));
                            // Settings_Id is added without the primary flags, so it stays DBNull
                            // until a parent key is given. A Category row with no Settings parent
                            // is still accepted.
                            AddKeyColumn(this, "Settings_Id", false);
                     }

                     public CategoryRow this[int index] { get { return (CategoryRow)Rows[index]; } }

                     public CategoryRow NewCategoryRow() { return (CategoryRow)NewRow(); }

                     public void AddCategoryRow(CategoryRow row) { Rows.Add(row); }

                     /// <summary>
                     /// Rows.Remove deletes the row at once. The default cascade rule of the
                     /// Category_TemplateFields constraint deletes that category's TemplateFields
                     /// rows with it.
                     /// </summary>
                     public void RemoveCategoryRow(CategoryRow row) { Rows.Remove(row); }

                     protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CategoryRow(builder); }

                     protected override Type GetRowType() { return typeof(CategoryRow); }
              }

              public class TemplateFieldsDataTable : DataTable
              {
                     public TemplateFieldsDataTable() : base()
                     {
                            TableName = "TemplateFields";
                            Columns.Add("LFField", typeof(string));
                            Columns.Add("DALVOTOField", typeof(string));
                            AddKeyColumn(this, "Category_Id", false);
                     }

                     public TemplateFieldsRow this[int index] { get { return (TemplateFieldsRow)Rows[index]; } }

                     public TemplateFieldsRow NewTemplateFieldsRow() { return (TemplateFieldsRow)NewRow(); }

                     public void AddTemplateFieldsRow(TemplateFieldsRow row) { Rows.Add(row); }

                     protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new TemplateFieldsRow(builder); }

                     protected override Type GetRowType() { return typeof(TemplateFieldsRow); }
              }

              public class SettingsRow : DataRow
              {
                     internal SettingsRow(DataRowBuilder builder) : base(builder) { }

                     public string DatabaseName { get { return (string)GetTyped(this, "DatabaseName"); } set { this["DatabaseName"] = value; } }
                     public string ServerName { get { return (string)GetTyped(this, "ServerName"); } set { this["ServerName"] = value; } }
                     public string DatabaseType { get { return (string)GetTyped(this, "DatabaseType"); } set { this["DatabaseType"] = value; } }
                     public string ScanType { get { return (string)GetTyped(this, "ScanType"); } set { this["ScanType"] = value; } }
                     public string DBServer { get { return (string)GetTyped(this, "DBServer"); } set { this["DBServer"] = value; } }
                     public string DBDatabase { get { return (string)GetTyped(this, "DBDatabase"); } set { this["DBDatabase"] = value; } }
                     public string DBUser { get { return (string)GetTyped(this, "DBUser"); } set { this["DBUser"] = value; } }
                     public string DBPassword { get { return (string)GetTyped(this, "DBPassword"); } set { this["DBPassword"] = value; } }
                     /// <summary>
                     /// DBAskForLogin is the only bool here. A row read from XML without that
                     /// element holds DBNull, so check IsDBAskForLoginNull before this typed read.
                     /// </summary>
                     public bool DBAskForLogin { get { return (bool)GetTyped(this, "DBAskForLogin"); } set { this["DBAskForLogin"] = value; } }

                     /// <summary>
                     /// Null checks cover only some columns. ServerName, DatabaseType and ScanType
                     /// have none, and DatabaseName has a check but no SetNull; DataRow.IsNull with
                     /// a column name works for any of them.
                     /// </summary>
                     public bool IsDatabaseNameNull() { return IsNull("DatabaseName"); }
                     public bool IsDBServerNull() { return IsNull("DBServer"); }
                     public bool IsDBUserNull() { return IsNull("DBUser"); }
                     public bool IsDBPasswordNull() { return IsNull("DBPassword"); }
                     public bool IsDBAskForLoginNull() { return IsNull("DBAskForLogin"); }
                     public void SetDBServerNull() { this["DBServer"] = DBNull.Value; }
                     public void SetDBDatabaseNull() { this["DBDatabase"] = DBNull.Value; }
                     public void SetDBUserNull() { this["DBUser"] = DBNull.Value; }
                     public void SetDBPasswordNull() { this["DBPassword"] = DBNull.Value; }
                     public void SetDBAskForLoginNull() { this["DBAskForLogin"] = DBNull.Value; }

                     /// <summary>
                     /// Returns the Category rows whose Settings_Id equals this row's key, or an
                     /// empty array when there are none. The cast works because the Category
                     /// table's GetRowType makes the array a CategoryRow[].
                     /// </summary>
                     public CategoryRow[] GetCategoryRows()
                     {
                            return (CategoryRow[])GetChildRows(Table.ChildRelations["Settings_Category"]);
                     }
              }

              public class CategoryRow : DataRow
              {
                     internal CategoryRow(DataRowBuilder builder) : base(builder) { }

                     public string CategoryID { get { return (string)GetTyped(this, "CategoryID"); } set { this["CategoryID"] = value; } }
                     public string CategoryName { get { return (string)GetTyped(this, "CategoryName"); } set { this["CategoryName"] = value; } }
                     public bool IsDefault { get { return (bool)GetTyped(this, "IsDefault"); } set { this["IsDefault"] = value; } }
                     public string Template { get { return (string)GetTyped(this, "Template"); } set { this["Template"] = value; } }
                     public string Folder { get { return (string)GetTyped(this, "Folder"); } set { this["Folder"] = value; } }
                     public string Volume { get { return (string)GetTyped(this, "Volume"); } set { this["Volume"] = value; } }
                     public string DocumentName { get { return (string)GetTyped(this, "DocumentName"); } set { this["DocumentName"] = value; } }

                     public bool IsCategoryNameNull() { return IsNull("CategoryName"); }
                     public bool IsTemplateNull() { return IsNull("Template"); }
                     public bool IsFolderNull() { return IsNull("Folder"); }
                     public bool IsVolumeNull() { return IsNull("Volume"); }
                     public bool IsDocumentNameNull() { return IsNull("DocumentName"); }
                     public void SetCategoryNameNull() { this["CategoryName"] = DBNull.Value; }
                     public void SetTemplateNull() { this["Template"] = DBNull.Value; }
                     public void SetFolderNull() { this["Folder"] = DBNull.Value; }
                     public void SetVolumeNull() { this["Volume"] = DBNull.Value; }

                     /// <summary>
                     /// Yields null when Settings_Id is DBNull or names no row, since GetParentRow
                     /// then finds no parent.
                     /// </summary>
                     public SettingsRow SettingsRow
                     {
                            get { return (SettingsRow)GetParentRow(Table.ParentRelations["Settings_Category"]); }
                     }

                     public TemplateFieldsRow[] GetTemplateFieldsRows()
                     {
                            return (TemplateFieldsRow[])GetChildRows(Table.ChildRelations["Category_TemplateFields"]);
                     }
              }

              public class TemplateFieldsRow : DataRow
              {
                     internal TemplateFieldsRow(DataRowBuilder builder) : base(builder) { }

                     /// <summary>
                     /// TemplateFieldsRow has no null checks, and a fresh row holds DBNull in both
                     /// columns, so set both before either is read.
                     /// </summary>
                     public string LFField { get { return (string)GetTyped(this, "LFField"); } set { this["LFField"] = value; } }
                     public string DALVOTOField { get { return (string)GetTyped(this, "DALVOTOField"); } set { this["DALVOTOField"] = value; } }
              }
       }
}
