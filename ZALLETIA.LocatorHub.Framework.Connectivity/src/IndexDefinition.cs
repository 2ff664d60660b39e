/*
 * Holds an index name and its column names as plain settable properties; nothing is validated or
 * copied.
 */
namespace ZALLETIA.LocatorHub.Framework.Connectivity
{
	public class IndexDefinition
	{
		private string _IndexName;
		public string IndexName {
			get { return _IndexName; }
			set { _IndexName = value; }
		}

		private string[] _IndexColumns;
		public string[] IndexColumns {
			get { return _IndexColumns; }
			set { _IndexColumns = value; }
		}
	}
}
