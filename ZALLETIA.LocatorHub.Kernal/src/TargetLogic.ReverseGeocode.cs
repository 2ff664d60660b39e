using System;
using System.Collections.Generic;
using System.Data;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.Framework.Connectivity;

namespace ZALLETIA.LocatorHub.Kernal
{
    /// <summary>
    /// The reverse geocode queries of a target over its own table of points, built through the
    /// connection's dialect pieces; values go in as parameters.
    /// </summary>
    public abstract partial class TargetLogic
    {
        private Dictionary<string, LocatorColumn> _ReverseGeocodeColumns;

        /// <summary>
        /// Table holding the target's points, override in the implementation
        /// </summary>
        protected virtual string ReverseGeocodeTableName
        {
            get { return ""; }
        }

        /// <summary>
        /// Defaults to X, override in the implementation to change
        /// </summary>
        protected virtual string XFieldName
        {
            get { return "X"; }
        }

        /// <summary>
        /// Defaults to Y, override in the implementation to change
        /// </summary>
        protected virtual string YFieldName
        {
            get { return "Y"; }
        }

        /// <summary>
        /// Columns of a reverse geocode result, by name: the default locator fields, X, Y, the
        /// distance and the confidence.
        /// </summary>
        protected virtual Dictionary<string, LocatorColumn> ReverseGeocodeColumnsDictionary
        {
            get
            {
                if (_ReverseGeocodeColumns == null)
                {
                    List<LocatorColumn> cols = DefaultLocatorFields();
                    cols.Add(new LocatorColumn("X", LocatorColumnType.Double));
                    cols.Add(new LocatorColumn("Y", LocatorColumnType.Double));
                    cols.Add(new LocatorColumn(Fields_ReverseGeocodeDistance, LocatorColumnType.Double));
                    cols.Add(new LocatorColumn(Fields_ReverseGeocodeConfidence, LocatorColumnType.Integer));
                    _ReverseGeocodeColumns = CreateLocatorFieldsDictionary(cols);
                }
                return _ReverseGeocodeColumns;
            }
        }

        protected virtual int GetResolutionFromDataRow(DataRow dataRow)
        {
            return GetSimpleResolution();
        }

        /// <summary>
        /// Up to queryCount records nearest first, with X, Y, LOCATOR_FAMILY_ID and
        /// LH_REVERSEGEOCODE_DISTANCE. Parameters: x, y, minx, miny, maxx, maxy, squared radius.
        /// </summary>
        protected virtual string CreateReverseGeocodeQuery(int queryCount)
        {
            DataConnection conn = ConnectedDatabase();
            string x = "B." + XFieldName;
            string y = "B." + YFieldName;
            string inBox = "SELECT " + conn.FieldShortCut(x, "X") + ", " + conn.FieldShortCut(y, "Y") + ", " +
                conn.FieldShortCut("B." + FamilyIdFieldName, Fields_LocatorFamilyID) + ", " +
                conn.FieldShortCut("(" + x + " - ::COL0) * (" + x + " - ::COL0) + (" + y + " - ::COL1) * (" + y + " - ::COL1)", "D2") +
                " FROM " + conn.TableShortCut(ReverseGeocodeTableName, "B") +
                " WHERE " + x + " >= ::COL2 AND " + y + " >= ::COL3 AND " + x + " <= ::COL4 AND " + y + " <= ::COL5";
            string inRadius = "SELECT X, Y, " + Fields_LocatorFamilyID + ", " + conn.FieldShortCut("SQRT(D2)", Fields_ReverseGeocodeDistance) +
                ", D2 FROM (" + inBox + ") A WHERE D2 <= ::COL6";
            string columns = " X, Y, " + Fields_LocatorFamilyID + ", " + Fields_ReverseGeocodeDistance + " FROM (" + inRadius;

            // Oracle limits rows before it sorts them, so it sorts first and limits outside
            if (conn.TypeOfConnection == ConnectionType.Oracle)
            {
                return "SELECT" + columns + " ORDER BY D2) R WHERE " + conn.MaxRecordClause(queryCount, MaxRecordClausePosition.WhereClause, false);
            }
            return "SELECT " + conn.MaxRecordClause(queryCount, MaxRecordClausePosition.FollowingSelectStatement, false) + columns +
                ") R ORDER BY D2" + conn.MaxRecordClause(queryCount, MaxRecordClausePosition.WhereClause, false);
        }

        /// <summary>
        /// Count of the records in a box (parameters minx, miny, maxx, maxy), narrowed by a filter on
        /// alias B.
        /// </summary>
        protected virtual string CreateEnclosingCountQuery(string filter)
        {
            DataConnection conn = ConnectedDatabase();
            string x = "B." + XFieldName;
            string y = "B." + YFieldName;
            return "SELECT " + conn.FieldShortCut("COUNT(*)", "Count") + " FROM " + conn.TableShortCut(ReverseGeocodeTableName, "B") +
                " WHERE " + x + " >= ::COL0 AND " + y + " >= ::COL1 AND " + x + " <= ::COL2 AND " + y + " <= ::COL3 " + filter;
        }
    }
}
