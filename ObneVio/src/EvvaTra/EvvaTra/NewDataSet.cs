/*
 * Parses the XML command file into an ImageData table with nested Action, Image and Field tables.
 * Each of these is a ChildTable whose rows are made as the typed class given to AddChild. ReadXml
 * widens the Image table with any extra attributes before handing the document to the inherited
 * reader. An ImageDataRow reaches its child rows through relations named "ImageData_" plus the
 * table name.
 */
using System;
using System.Data;
using System.Xml;

namespace ObneVio.EvvaTra.EvvaTra
{
	/// <summary>
	/// Typed DataSet behind the command file:
	/// &lt;ImageData&gt;&lt;Action&gt;View&lt;/Action&gt;&lt;Image id="..." app="..." catid="..." /&gt;
	/// &lt;Field name="data..." value="..." /&gt;&lt;/ImageData&gt;
	/// </summary>
	internal class NewDataSet : DataSet
	{
		private ImageDataDataTable m_tableImageData;

		public NewDataSet()
		{
			DataSetName = "NewDataSet";
			m_tableImageData = new ImageDataDataTable();
			Tables.Add(m_tableImageData);
			// AddChild joins each new table to ImageData's key column, so ImageData must already
			// be in Tables.
			AddChild("Action", typeof(ActionRow), "Action_Column");
			AddChild("Image", typeof(ImageRow), "id", "app", "catid");
			AddChild("Field", typeof(FieldRow), "name", "value");
		}

		public ImageDataDataTable ImageData { get { return m_tableImageData; } }

		/// <summary>
		/// Reads a command file. Each further Image attribute gets a column of its own, so any
		/// attribute can be a $token$.
		/// </summary>
		public new XmlReadMode ReadXml(XmlReader reader)
		{
			// The whole document is loaded first so its attributes can be scanned before any data
			// is read. Because that load consumes the reader, the base reader is then fed from an
			// XmlNodeReader over the loaded document.
			XmlDocument doc = new XmlDocument();
			doc.Load(reader);
			// An attribute name already present, such as id, app or catid, or one seen on an
			// earlier Image element, is skipped, so each name gets one string column. Added
			// columns stay on the table for later reads.
			foreach (XmlElement image in doc.GetElementsByTagName("Image"))
				foreach (XmlAttribute attr in image.Attributes)
					if (!Tables["Image"].Columns.Contains(attr.Name))
						Tables["Image"].Columns.Add(new DataColumn(attr.Name, typeof(string), null, MappingType.Attribute));
			return base.ReadXml(new XmlNodeReader(doc));
		}

		/// <summary>
		/// Adds a table nested in ImageData. A single column named like the table holds the
		/// element's text; other columns are attributes.
		/// </summary>
		private void AddChild(string strTable, Type rowType, params string[] columns)
		{
			DataTable table = new ChildTable(strTable, rowType);
			foreach (string strName in columns)
				table.Columns.Add(new DataColumn(strName, typeof(string), null, strName == strTable + "_Column" ? MappingType.SimpleContent : MappingType.Attribute));
			table.Columns.Add(new DataColumn("ImageData_Id", typeof(int), null, MappingType.Hidden));
			Tables.Add(table);
			// ImageDataRow passes this relation name to GetChildRows, so it must stay "ImageData_"
			// plus the table name.
			Relations.Add(new DataRelation("ImageData_" + strTable, m_tableImageData.Columns["ImageData_Id"], table.Columns["ImageData_Id"]) { Nested = true });
		}

		private static string GetTyped(DataRow row, string strColumn)
		{
			object value = row[strColumn];
			if (value == DBNull.Value)
				throw new StrongTypingException("The value for column '" + strColumn + "' in table '" + row.Table.TableName + "' is DBNull.", null);
			return (string)value;
		}

		public class ImageDataDataTable : DataTable
		{
			public ImageDataDataTable() : base("ImageData")
			{
				DataColumn col = Columns.Add("ImageData_Id", typeof(int));
				col.ColumnMapping = MappingType.Hidden;
				col.AutoIncrement = true;
			}

			public ImageDataRow this[int index] { get { return (ImageDataRow)Rows[index]; } }

			protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new ImageDataRow(builder); }

			protected override Type GetRowType() { return typeof(ImageDataRow); }
		}

		private class ChildTable : DataTable
		{
			private Type m_rowType;

			public ChildTable(string strName, Type rowType) : base(strName) { m_rowType = rowType; }

			/// <summary>
			/// Activator finds only public constructors by default, which is why ActionRow,
			/// ImageRow and FieldRow have a public constructor taking a DataRowBuilder.
			/// </summary>
			protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return (DataRow)Activator.CreateInstance(m_rowType, builder); }

			protected override Type GetRowType() { return m_rowType; }
		}

		public class ImageDataRow : DataRow
		{
			internal ImageDataRow(DataRowBuilder builder) : base(builder) { }

			public ActionRow[] GetActionRows() { return (ActionRow[])GetChildRows("ImageData_Action"); }

			public ImageRow[] GetImageRows() { return (ImageRow[])GetChildRows("ImageData_Image"); }

			public FieldRow[] GetFieldRows() { return (FieldRow[])GetChildRows("ImageData_Field"); }
		}

		public class ActionRow : DataRow
		{
			public ActionRow(DataRowBuilder builder) : base(builder) { }

			public string Action_Column { get { return GetTyped(this, "Action_Column"); } }
		}

		public class ImageRow : DataRow
		{
			public ImageRow(DataRowBuilder builder) : base(builder) { }

			public string id { get { return GetTyped(this, "id"); } }
		}

		public class FieldRow : DataRow
		{
			public FieldRow(DataRowBuilder builder) : base(builder) { }

			public string name { get { return GetTyped(this, "name"); } }

			public string value { get { return GetTyped(this, "value"); } }
		}
	}
}
