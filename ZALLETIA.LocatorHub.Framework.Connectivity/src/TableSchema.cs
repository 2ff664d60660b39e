/*
 * Groups what describes one table: its name, column definitions, primary key name and columns, and
 * indexes. Arrays are stored and returned as the same instances, so changing an element in a
 * caller's array changes the schema. No property is checked or given a default, so unset arrays
 * stay null.
 */
namespace ZALLETIA.LocatorHub.Framework.Connectivity
{
	public class TableSchema
	{
		private string _TableName;
		private string _PrimaryKeyName;
		private string[] _PrimaryKeyColumns;
		private DataColumnDefinition[] _DataColumns;
		private IndexDefinition[] _IndexDefinitions;

		public string TableName {
			get { return _TableName; }
			set { _TableName = value; }
		}
		public DataColumnDefinition[] DataColumns {
			get { return _DataColumns; }
			set { _DataColumns = value; }
		}

		public string PrimaryKeyName {
			get { return _PrimaryKeyName; }
			set { _PrimaryKeyName = value; }
		}

		public string[] PrimaryKeyColumns {
			get { return _PrimaryKeyColumns; }
			set { _PrimaryKeyColumns = value; }
		}

		public IndexDefinition[] Indexes {
			get { return _IndexDefinitions; }
			set { _IndexDefinitions = value; }
		}
	}
}
