/*
 * Carries the outcome of a locator match for XML serialization in the locatorhub namespace. It
 * holds a result code, a matched record, a list of pick items, a score, a coordinate system number
 * and status, a message and a cache identifier. MatchResult's fields start at -1, empty strings or
 * NotRequired until they are set, and nothing here checks that TypeOfResult agrees with which of
 * MatchedRecord and PickListItems is filled. PickItemCollection can flatten its items into a
 * DataTable for binding.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZALLETIA.LocatorHub.Client
{
    [XmlType(TypeName="MatchResult",Namespace="http://www.zalletia.com/locatorhub")]
    [XmlRoot(Namespace="http://www.zalletia.com/locatorhub")]
    [Serializable()]
    public class MatchResult
    {
        private MatchResultCodes _TypeOfResult;
        private PickItemCollection _PickListItems;
        private LocatorMatchedRecord _MatchedRecord;
        private Int32 _ReturnedCoordinateSystem = -1;
        private String _CustomMessage = "";
        private String _CacheIdentifier = "";
        private CoordinateProjectionStatus _CoordinateSystem = CoordinateProjectionStatus.NotRequired;
        private double _MatchedRecordScore = -1;

        public MatchResultCodes TypeOfResult
        {
            get { return _TypeOfResult; }
            set { _TypeOfResult = value; }
        }

        public PickItemCollection PickListItems
        {
            get { return _PickListItems; }
            set { _PickListItems = value; }
        }

        public double MatchedRecordScore
        {
            get { return _MatchedRecordScore; }
            set { _MatchedRecordScore = value; }
        }

        public LocatorMatchedRecord MatchedRecord
        {
            get { return _MatchedRecord; }
            set { _MatchedRecord = value; }
        }

        public String CustomMessage
        {
            get { return _CustomMessage; }
            set { _CustomMessage = value; }
        }

        public Int32 ReturnedCoordinateSystem
        {
            get { return _ReturnedCoordinateSystem; }
            set { _ReturnedCoordinateSystem = value; }
        }

        public CoordinateProjectionStatus CoordinateSystemStatus
        {
            get { return _CoordinateSystem; }
            set { _CoordinateSystem = value; }
        }

        public String CacheIdentifier
        {
            get { return _CacheIdentifier; }
            set { _CacheIdentifier = value; }
        }

    }

    [XmlType( Namespace = "http://www.zalletia.com/locatorhub")]
    [Serializable()]
    public class PickItemCollection : List<PickItem>
    {
        /// <summary>
        /// Converts the collection to a datatable
        /// </summary>
        /// <returns></returns>
        public System.Data.DataTable ToDataTable()
        {
            // The columns are added without a type, which DataTable treats as String, so each
            // value is stored converted to String. Column order matches the row[0] to row[3]
            // assignments below.
            System.Data.DataTable tbl = new System.Data.DataTable();
            tbl.Columns.Add("RecordId");
            tbl.Columns.Add("Score");
            tbl.Columns.Add("Description");
            tbl.Columns.Add("HasChildren");
            foreach (PickItem itm in this)
            {
                System.Data.DataRow row = tbl.NewRow();
                row[0] = itm.RecordId;
                row[1] = itm.Score;
                row[2] = itm.Description;
                row[3] = itm.HasChildren;
                tbl.Rows.Add(row);
            }
            return tbl;
        }
    }


    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]
    [Serializable()]
    public class PickItem
    {
        [XmlAttribute("S")]
        private Double _Score;
        [XmlAttribute("D")]
        private String _Description;
        [XmlAttribute("I")]
        private Int32 _RecordId;
        [XmlAttribute("F")]
        private Boolean _ResultsInNewPickList;


        /// <summary>
        /// XmlSerializer uses this parameterless constructor to create an item before filling it.
        /// </summary>
        public PickItem()
        {

        }

        public PickItem(Double score, String description, Int32 recordId, Boolean hasChildren)
        {
            this._Score = score;
            this._Description = description;
            this._RecordId = recordId;
            this._ResultsInNewPickList = hasChildren;
        }

        public Double Score
        {
            get { return _Score; }
            set { _Score = value; }
        }

        public String Description
        {
            get { return _Description; }
            set { _Description = value; }
        }

        public Int32 RecordId
        {
            get { return _RecordId; }
            set { _RecordId = value; }
        }

        /// <summary>
        /// Backed by _ResultsInNewPickList, which the constructor's hasChildren argument sets.
        /// </summary>
        public Boolean HasChildren
        {
            get { return _ResultsInNewPickList; }
            set { _ResultsInNewPickList = value; }
        }
    }

}
