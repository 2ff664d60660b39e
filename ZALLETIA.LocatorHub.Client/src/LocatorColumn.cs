/*
 * Describes one field of a match result row by its name and LocatorColumnType, both fixed at
 * construction with no setters.
 */
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace ZALLETIA.LocatorHub.Client
{
    /// <summary>
    /// Provides a description of the properties for 
    /// a single field within a result row of a match
    /// result.
    /// </summary>
    public class LocatorColumn
    {
        private string _FieldName;
        private LocatorColumnType _ColumnType;

        public LocatorColumn(string inColumnName, LocatorColumnType inLocatorFieldType)
        {
            _FieldName = inColumnName;
            _ColumnType = inLocatorFieldType;
        }

        /// <summary>
        /// Builds a separate column with the same name and type; a null source throws
        /// NullReferenceException.
        /// </summary>
        public LocatorColumn(LocatorColumn columnToClone)
            : this(columnToClone.ColumnName, columnToClone.ColumnType)
        { }

        public string ColumnName
        {
            get
            {
                return _FieldName;
            }
        }

        public LocatorColumnType ColumnType
        {
            get
            {
                return _ColumnType;
            }
        }
    }


}
