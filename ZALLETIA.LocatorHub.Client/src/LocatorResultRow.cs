/*
 * Holds locator results as typed rows over a column list and moves them to and from XML and
 * DataTable. LocatorColumnCollection keeps the ordered columns plus a map from name to position.
 * LocatorResultRow stores one value per column, starts each at DBNull, and coerces each value to
 * its column's type when it is set. LocatorMatchedRecord is a single row and LocatorResultTable a
 * set of rows; both write C elements describing the columns, then R elements holding one V per
 * column, and they read that same layout back, rebuilding the columns before any value is set.
 * Null values travel as xsi:nil and come back as DBNull.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.IO;
using System.Reflection;

namespace ZALLETIA.LocatorHub.Client
{
    /// <summary>
    /// Values are stored by column position in _Values, which has one slot per column after any
    /// constructor or BindRow; access by name goes through the column collection's ordinal map.
    /// </summary>
    public class LocatorResultRow
    {
        /// <summary>
        /// Shared with LocatorMatchedRecord, which exposes it as Columns and writes it out in
        /// WriteXml.
        /// </summary>
        internal LocatorColumnCollection _Columns;
        List<object> _Values = new List<object>();
        /// <summary>
        /// Starts with no columns and therefore no value slots; a row built this way holds nothing
        /// until BindRow supplies columns.
        /// </summary>
        internal LocatorResultRow()
        {
            _Columns = new LocatorColumnCollection(null);
            _Values = new List<object>();
            for (Int32 i = 0; i < _Columns.Count; i++)
            {
                _Values.Add(DBNull.Value);
            }
        }

        /// <summary>
        /// Copies the column array into a new collection; duplicate column names throw while that
        /// collection builds its lookup.
        /// </summary>
        internal LocatorResultRow(LocatorColumn[] inColumns)
        {
            _Columns = new LocatorColumnCollection(inColumns);
            _Values = new List<object>();
            for (Int32 i = 0; i < _Columns.Count; i++)
            {
                _Values.Add(DBNull.Value);
            }
        }

        /// <summary>
        /// Uses the given collection as it is, without copying it.
        /// </summary>
        internal LocatorResultRow(LocatorColumnCollection inColumns)
        {
            _Columns = inColumns;
            _Values = new List<object>();
            for (Int32 i = 0; i < _Columns.Count; i++)
            {
                _Values.Add(DBNull.Value);
            }
        }

        /// <summary>
        /// Replaces the columns and discards every earlier value, leaving one DBNull per new
        /// column; ReadXml relies on this before it sets values by position.
        /// </summary>
        internal void BindRow(LocatorColumnCollection inCols)
        {
            _Columns = inCols;
            _Values = new List<object>();
            for (Int32 i = 0; i < _Columns.Count; i++)
            {
                _Values.Add(DBNull.Value);
            }

        }
        
        /// <summary>
        /// An unknown name gets -1 from GetOrdinal, and indexing _Values with -1 throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public object GetValue(String inFieldName)
        {
            return GetValue(_Columns.GetOrdinal(inFieldName));
        }

        public object GetValue(Int32 i)
        {
            return _Values[i];
        }

        /// <summary>
        /// Stores null and DBNull alike as DBNull. Other values are stored under the column's type.
        /// Most cases unbox directly, which needs the exact boxed type, so a boxed Int32 given to a
        /// Long column throws InvalidCastException. Double and Integer go through text instead, so
        /// a string or another numeric type works: 42L or "42" both store Int32 42, while 3.5 given
        /// to an Integer column throws FormatException. A column type with no case leaves the slot
        /// unchanged.
        /// </summary>
        public void SetValue(Int32 i,  object value)
        {
            if (value == null )
            {
                _Values[i] = DBNull.Value;
                return;
            }

            if (value == DBNull.Value)
            {
                _Values[i] = DBNull.Value;
                return;
            }

            switch (_Columns[i].ColumnType)
            {
                case LocatorColumnType.Boolean:
                    _Values[i] = (Boolean)value;
                    break;
                case LocatorColumnType.Byte:
                    _Values[i] = (Byte)value;
                    break;
                case LocatorColumnType.ByteArray:
                    _Values[i] = (Byte[])value;
                    break;
                case LocatorColumnType.Char:
                    _Values[i] = (Char)value;
                    break;
                case LocatorColumnType.DateTime:
                    _Values[i] = (DateTime)value;
                    break;
                case LocatorColumnType.Decimal:
                    _Values[i] = (Decimal)value;
                    break;
                case LocatorColumnType.Double:
                    _Values[i] = Double.Parse(value.ToString());
                    break;
                case LocatorColumnType.Integer:
                    _Values[i] = Int32.Parse(value.ToString());
                    break;
                case LocatorColumnType.Long:
                    _Values[i] = (Int64)value;
                    break;
                case LocatorColumnType.Short:
                    _Values[i] = (Int16)value;
                    break;
                case LocatorColumnType.Single:
                    _Values[i] = (Single)value;
                    break;
                // String accepts any value and stores its ToString text.
                case LocatorColumnType.String:
                    _Values[i] = value.ToString();
                    break;
                case LocatorColumnType.Point:
                    _Values[i] = (Point)value;
                    break;
                case LocatorColumnType.Envelope:
                    _Values[i] = (Envelope)value;
                    break;
            }
        }

        /// <summary>
        /// Resolves the name through GetOrdinal, so an unknown name reaches SetValue as -1 and
        /// throws there.
        /// </summary>
        public void SetValue(String inFieldName, object value)
        {
            SetValue(_Columns.GetOrdinal(inFieldName), value);
        }

        /// <summary>
        /// Gets or Sets a specific value in the table
        /// </summary>
        public object this[Int32 i]
        {
            get { return GetValue(i); }
            set { SetValue(i, value); }
        }

        /// <summary>
        /// Gets or Sets a specific value in the table
        /// </summary>
        public object this[String inFieldName]
        {
            get { return GetValue(inFieldName); }
            set { SetValue(inFieldName, value); }
        }

        /// <summary>
        /// Copies the row's values into a new DataRow by position, for as many columns as cols
        /// holds, then appends it; DBNull passes straight through as the DataTable's null.
        /// </summary>
        internal static void AddRowData(System.Data.DataTable dt, LocatorResultRow r, LocatorColumnCollection cols)
        {
            System.Data.DataRow row = dt.NewRow();
            for (Int32 i = 0; i < cols.Count; i++)
            {
                row[i] = r.GetValue(i);
            }
            dt.Rows.Add(row);
        }

        /// <summary>
        /// Adds one DataTable column per locator column, in the same order and with the same names,
        /// typed through DecodeColumnType, so positions line up with AddRowData.
        /// </summary>
        internal static void AddDataColumns(LocatorColumnCollection incols, System.Data.DataTable dt)
        {
            foreach (LocatorColumn col in incols)
            {
                dt.Columns.Add(col.ColumnName, DecodeColumnType(col.ColumnType));
            }
        }

        /// <summary>
        /// Maps locator column types to .net types.
        /// </summary>
        internal static Type DecodeColumnType(LocatorColumnType inType)
        {
            switch (inType)
            {
                case LocatorColumnType.Boolean:
                    return typeof(Boolean);
                case LocatorColumnType.Byte:
                    return typeof(Byte);
                case LocatorColumnType.ByteArray:
                    return typeof(Byte[]);
                case LocatorColumnType.Char:
                    return typeof(Char);
                case LocatorColumnType.DateTime:
                    return typeof(DateTime);
                case LocatorColumnType.Decimal:
                    return typeof(Decimal);
                case LocatorColumnType.Double:
                    return typeof(Double);
                case LocatorColumnType.Envelope:
                    return typeof(Envelope);
                case LocatorColumnType.Integer:
                    return typeof(Int32);
                case LocatorColumnType.Long:
                    return typeof(Int64);
                case LocatorColumnType.Point:
                    return typeof(Point);
                case LocatorColumnType.Short:
                    return typeof(Int16);
                case LocatorColumnType.Single:
                    return typeof(Single);
                case LocatorColumnType.String:
                    return typeof(String);
                // Unknown and any unlisted type map to null.
                case LocatorColumnType.Unknown:
                    return null;
                default:
                    return null;
            }
        }

    }

    /// <summary>
    /// A single result row that serializes itself with its column definitions. XmlSchemaProvider
    /// makes XmlSerializer take this type's schema and type name from the static
    /// GetSchema(XmlSchemaSet) method below.
    /// </summary>
    [XmlSchemaProvider("GetSchema")]
    public class LocatorMatchedRecord : LocatorResultRow, IXmlSerializable
    {
        /// <summary>
        /// XmlSerializer needs this parameterless constructor; it creates the record before ReadXml
        /// binds the real columns.
        /// </summary>
        public LocatorMatchedRecord() : base()
        { }

        public LocatorMatchedRecord(LocatorColumn[] inColumns) : base(inColumns)
        { }

        public LocatorColumnCollection Columns
        {
            get { return _Columns; }
        }
        #region IXmlSerializable Members
        public XmlSchema GetSchema()
        {
            throw new Exception("The method or operation is not implemented.");
        }

        /// <summary>
        /// Expects the wrapper element, then C elements with n (name) and t (type enum name)
        /// attributes, then an optional R element of V values. Enum.Parse is case-sensitive and
        /// throws on a t that is not a LocatorColumnType name. Once all C elements are read,
        /// BindRow replaces the columns and clears the values.
        /// </summary>
        public void ReadXml(XmlReader reader)
        {
            String strNS = "http://www.zalletia.com/locatorhub";

            List<LocatorColumn> cols = new List<LocatorColumn>();

            // Load the columns
            reader.ReadStartElement();
            while (reader.IsStartElement("C", strNS))
            {
                String colName = reader["n"];
                LocatorColumnType clType = (LocatorColumnType)Enum.Parse(typeof(LocatorColumnType), reader["t"]);
                cols.Add(new LocatorColumn(colName, clType));
                // ReadStartElement on an empty C element moves past it whole, landing on the next
                // sibling.
                reader.ReadStartElement();
            }

            // Bind the Row to the columns
            BindRow(new LocatorColumnCollection(cols.ToArray()));

            // Load the Rows one by one
            if (reader.IsStartElement("R", strNS))
            {
                // V elements fill columns by position: the nth V sets the nth column, converted
                // from text by CastStringToValue using that column's type. A V with any attribute,
                // such as xsi:nil, is taken as null and its content is not read.
                Int32 icount = 0;
                reader.ReadStartElement();
                while (reader.IsStartElement("V", strNS))
                {
                    if (reader.AttributeCount == 0)
                    {
                        this.SetValue(icount, CastStringToValue(reader.ReadElementContentAsString(), cols[icount].ColumnType));
                    }
                    else
                    {
                        this.SetValue(icount, DBNull.Value);
                        reader.ReadStartElement();
                    }
                    icount++;
                }
            }
            // These two reads close R and then the wrapper element.
            reader.ReadEndElement();
            reader.ReadEndElement();
        }

        /// <summary>
        /// Writes content only; the serializer writes the wrapper element around it. Each column
        /// becomes a C element, and the values become one R element with a V per column in column
        /// order, which is the order ReadXml assigns them back.
        /// </summary>
        public void WriteXml(XmlWriter writer)
        {
            String strNS = "http://www.zalletia.com/locatorhub";

            // Write out the Columns
            if (_Columns != null)
            {
                foreach (LocatorColumn col in _Columns)
                {
                    writer.WriteStartElement("C", strNS);
                    writer.WriteAttributeString("n", col.ColumnName);
                    writer.WriteAttributeString("t", col.ColumnType.ToString());
                    writer.WriteEndElement();
                }

                // Write out the Rows
                writer.WriteStartElement("R", strNS);

                Object  value;
                for (Int32 i = 0; i < _Columns.Count; i++)
                {
                    value = this.GetValue(i);
                    // Null and DBNull are written as an empty V with xsi:nil="true", which ReadXml
                    // turns back into DBNull through its attribute check.
                    if (value == null || value == (object)DBNull.Value)
                    {
                        writer.WriteStartElement("V", strNS);
                        writer.WriteAttributeString("xsi", "nil", XmlSchema.InstanceNamespace, "true");
                        writer.WriteEndElement();
                        continue;
                    }
                    switch (_Columns[i].ColumnType)
                    {
                        
                        case LocatorColumnType.ByteArray:
                            writer.WriteElementString("V", strNS, System.Convert.ToBase64String((Byte[])value));
                            break;
                        case LocatorColumnType.Byte:
                            writer.WriteElementString("V", strNS, XmlConvert.ToString((Byte)value));
                            break;
                        case LocatorColumnType.Boolean:
                            writer.WriteElementString("V", strNS, XmlConvert.ToString((Boolean)value));
                            break;
                        case LocatorColumnType.Char:
                            writer.WriteElementString("V", strNS, XmlConvert.ToString((Char)value));
                            break;
                        case LocatorColumnType.DateTime:
                            // The DateTime is converted to local time and written with its offset;
                            // XmlConvert.ToDateTime reads it back in CastStringToValue.
                            writer.WriteElementString("V", strNS, XmlConvert.ToString((DateTime)value, XmlDateTimeSerializationMode.Local));
                            break;
                        case LocatorColumnType.Decimal:
                            writer.WriteElementString("V", strNS, XmlConvert.ToString((Decimal)value));
                            break;
                        case LocatorColumnType.Double:
                            writer.WriteElementString("V", strNS, XmlConvert.ToString((Double)value));
                            break;
                        case LocatorColumnType.Envelope:
                            // Envelope and Point are written with ToString and read back with
                            // their Parse methods, so the two formats have to stay in step.
                            writer.WriteElementString("V", strNS, value.ToString());
                            break;
                        case LocatorColumnType.Integer:
                            writer.WriteElementString("V", strNS, XmlConvert.ToString((Int32)value));
                            break;
                        case LocatorColumnType.Long:
                            writer.WriteElementString("V", strNS, XmlConvert.ToString((Int64)value));
                            break;
                        case LocatorColumnType.Point:
                            writer.WriteElementString("V", strNS, value.ToString());
                            break;
                        case LocatorColumnType.Short:
                            writer.WriteElementString("V", strNS, XmlConvert.ToString((Int16)value));
                            break;
                        case LocatorColumnType.Single:
                            writer.WriteElementString("V", strNS, XmlConvert.ToString((Single)value));
                            break;
                        case LocatorColumnType.String:
                            writer.WriteElementString("V", strNS, ((String)value));
                            break;
                    }
                }
                writer.WriteEndElement();
            }
        }

        /// <summary>
        /// Defines THIS XML schema 
        /// </summary>
        public static XmlQualifiedName GetSchema(XmlSchemaSet xs)
        {
            // Get locator table schema
            XmlSerializer ser = new XmlSerializer(typeof(XmlSchema));
            // Reads the LocatorSchema.xsd resource embedded under this namespace from the assembly
            // that holds MatchResult, adds it to the serializer's schema set, and names
            // LocatorMatchedRecord in the locatorhub namespace as this type's schema type.
            Assembly asm = typeof(MatchResult).Assembly;
            using (System.IO.Stream s = asm.GetManifestResourceStream(typeof(LocatorMatchedRecord).Namespace + ".LocatorSchema.xsd"))
            {
                XmlSchema sc = (XmlSchema)ser.Deserialize(new System.Xml.XmlTextReader(s));

                // Add the table schema
                xs.XmlResolver = new System.Xml.XmlUrlResolver();
                xs.Add(sc);
            }
            return new XmlQualifiedName("LocatorMatchedRecord", "http://www.zalletia.com/locatorhub");
        }
        #endregion
        
        /// <summary>
        /// Used by the generic read xml to generate strongly typed objects from a string value and a columnType from the DB
        /// </summary>
        internal static Object CastStringToValue(String inValue, LocatorColumnType inType)
        {
            // Reverses the WriteXml formatting: each type is parsed with the matching XmlConvert,
            // Base64 or Parse call, and a malformed string throws from that call. Unknown and
            // unlisted types yield DBNull.
            switch (inType)
            {
                case LocatorColumnType.Boolean:
                    return XmlConvert.ToBoolean(inValue);
                case LocatorColumnType.Byte:
                    return XmlConvert.ToByte(inValue);
                case LocatorColumnType.ByteArray:
                    return System.Convert.FromBase64String(inValue);
                case LocatorColumnType.Char:
                    return XmlConvert.ToChar(inValue);
                case LocatorColumnType.DateTime:
                    return XmlConvert.ToDateTime(inValue);
                case LocatorColumnType.Decimal:
                    return XmlConvert.ToDecimal(inValue);
                case LocatorColumnType.Double:       
                    return XmlConvert.ToDouble(inValue);
                case LocatorColumnType.Envelope:
                    return Envelope.Parse(inValue);
                case LocatorColumnType.Integer:
                    return XmlConvert.ToInt32(inValue);
                case LocatorColumnType.Long:
                    return XmlConvert.ToInt64(inValue);
                case LocatorColumnType.Point:
                    return Point.Parse(inValue);
                case LocatorColumnType.Short:
                    return XmlConvert.ToInt16(inValue);
                case LocatorColumnType.Single:
                    return XmlConvert.ToSingle(inValue);
                case LocatorColumnType.String:
                    return inValue;
                default:
                    return DBNull.Value;
            }
        }

        /// <summary>
        /// Converts the match result into a datatable object for binding
        /// </summary>
        /// <returns></returns>
        public System.Data.DataTable ToDataTable()
        {
            // The resulting table has exactly one row, holding this record's values.
            System.Data.DataTable tbl = new System.Data.DataTable();
            AddDataColumns(this.Columns, tbl);
            AddRowData(tbl, this, this.Columns);
            return tbl;
        }

    }

    /// <summary>
    /// A set of rows over one column collection; its XML repeats the record layout, with one R
    /// element per row.
    /// </summary>
    [XmlSchemaProvider("GetSchema")]
    public class LocatorResultTable : IXmlSerializable
    {
        LocatorColumnCollection _Columns;
        LocatorResultRowCollection _Rows;

        /// <summary>
        /// Leaves _Rows null, so Rows returns null until ReadXml builds the columns and the row
        /// collection.
        /// </summary>
        public LocatorResultTable()
        {
            _Columns = new LocatorColumnCollection(null);
        }

        public LocatorResultTable(LocatorColumn[] inColumns)
        {
            _Columns = new LocatorColumnCollection(inColumns);
            // The row collection is built from the same column collection the table exposes.
            _Rows = new LocatorResultRowCollection(_Columns);
        }

        public LocatorColumnCollection Columns
        {
            get { return _Columns; }
        }

        public LocatorResultRowCollection Rows
        {
            get { return _Rows; }
        }

        #region IXmlSerializable Members
        public XmlSchema GetSchema()
        {
            throw new Exception("The method or operation is not implemented.");
        }

        /// <summary>
        /// Reads the same C layout as the record, replaces both columns and rows, then reads R
        /// elements until none remain. Each R fills a new row from Rows.InsertNewRow by position,
        /// as in LocatorMatchedRecord.ReadXml; after its V elements the R end tag is read, and the
        /// final read closes the wrapper.
        /// </summary>
        public void ReadXml(XmlReader reader)
        {
            String strNS = "http://www.zalletia.com/locatorhub";

            List<LocatorColumn> cols = new List<LocatorColumn>();

            // Load the columns
            reader.ReadStartElement();
            while (reader.IsStartElement("C", strNS))
            {
                String colName = reader["n"];
                LocatorColumnType clType = (LocatorColumnType)Enum.Parse(typeof(LocatorColumnType), reader["t"]);
                cols.Add(new LocatorColumn(colName, clType));
                reader.ReadStartElement();
            }

            // Bind the Row to the columns
            this._Columns = new LocatorColumnCollection(cols.ToArray());
            this._Rows = new LocatorResultRowCollection(_Columns);

            // Load the Rows one by one
            while (reader.IsStartElement("R", strNS))
            {
                LocatorResultRow lrr = Rows.InsertNewRow();

                Int32 icount = 0;
                String rowNo = reader["id"];
                reader.ReadStartElement();
                while (reader.IsStartElement("V", strNS))
                {
                    if (reader.AttributeCount == 0)
                    {
                        lrr.SetValue(icount, LocatorMatchedRecord.CastStringToValue(reader.ReadElementContentAsString(), cols[icount].ColumnType));
                    }
                    else
                    {
                        lrr.SetValue(icount, DBNull.Value);
                        reader.ReadStartElement();
                    }
                    icount++;
                }

                reader.ReadEndElement();
            }
            reader.ReadEndElement();
            
        }

        /// <summary>
        /// Same layout as the record writer, except there is one R per row and each R carries an id
        /// attribute numbered from 0 in enumeration order. Columns and rows are checked for null
        /// separately, so a table from the parameterless constructor writes its columns and no R.
        /// </summary>
        public void WriteXml(XmlWriter writer)
        {
            String strNS = "http://www.zalletia.com/locatorhub";
            
            // Write out the Columns
            if (_Columns != null)
            {
                foreach (LocatorColumn col in _Columns)
                {
                    writer.WriteStartElement("C", strNS);
                    writer.WriteAttributeString("n", col.ColumnName);
                    writer.WriteAttributeString("t", col.ColumnType.ToString());
                    writer.WriteEndElement();
                }
            }
            // Write out the Rows
            if (_Rows != null)
            {
                Int32 i = 0;
                foreach (LocatorResultRow r in _Rows)
                {

                    writer.WriteStartElement("R", strNS);                    
                    writer.WriteAttributeString("id", i.ToString());
                    i++;

                    Object value;
                    for (Int32 j = 0; j < _Columns.Count; j++)
                    {
                        value = r.GetValue(j);
                        if (value == null || value == (object)DBNull.Value)
                        {
                            writer.WriteStartElement("V", strNS);
                            writer.WriteAttributeString("xsi", "nil", XmlSchema.InstanceNamespace, "true");
                            writer.WriteEndElement();
                            continue; 
                        }
                        switch (_Columns[j].ColumnType)
                        {             
                            case LocatorColumnType.Boolean:
                                writer.WriteElementString("V", strNS, XmlConvert.ToString((Boolean)value));
                                break;
                            case LocatorColumnType.ByteArray:
                                writer.WriteElementString("V", strNS, System.Convert.ToBase64String((Byte[])value));
                                break;
                            case LocatorColumnType.Byte:
                                writer.WriteElementString("V", strNS, XmlConvert.ToString((Byte)value));
                                break;
                            case LocatorColumnType.Char:
                                writer.WriteElementString("V", strNS, XmlConvert.ToString((Char)value));
                                break;
                            case LocatorColumnType.DateTime:
                                writer.WriteElementString("V", strNS, XmlConvert.ToString((DateTime)value, XmlDateTimeSerializationMode.Local));
                                break;
                            case LocatorColumnType.Decimal:
                                writer.WriteElementString("V", strNS, XmlConvert.ToString((Decimal)value));
                                break;
                            case LocatorColumnType.Double:
                                writer.WriteElementString("V", strNS, XmlConvert.ToString((Double)value));
                                break;
                            case LocatorColumnType.Envelope:
                                writer.WriteElementString("V", strNS, value.ToString());
                                break;
                            case LocatorColumnType.Integer:
                                writer.WriteElementString("V", strNS, XmlConvert.ToString((Int32)value));
                                break;
                            case LocatorColumnType.Long:
                                writer.WriteElementString("V", strNS, XmlConvert.ToString((Int64)value));
                                break;
                            case LocatorColumnType.Point:
                                writer.WriteElementString("V", strNS, value.ToString());
                                break;
                            case LocatorColumnType.Short:
                                writer.WriteElementString("V", strNS, XmlConvert.ToString((Int16)value));
                                break;
                            case LocatorColumnType.Single:
                                writer.WriteElementString("V", strNS, XmlConvert.ToString((Single)value));
                                break;
                            case LocatorColumnType.String:
                                writer.WriteElementString("V", strNS, ((String)value));
                                break;
                        }
                    }
                    writer.WriteEndElement();
                }
            }
        }

        /// <summary>
        /// Defines THIS XML schema 
        /// </summary>
        public static XmlQualifiedName GetSchema(XmlSchemaSet xs)
        {
            // Get locator table schema
            XmlSerializer ser = new XmlSerializer(typeof(XmlSchema));
            // Loads the same embedded LocatorSchema.xsd, here from the executing assembly, and
            // names LocatorTable as this type's schema type.
            using (System.IO.Stream s = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(typeof(LocatorMatchedRecord).Namespace + ".LocatorSchema.xsd"))
            {
                XmlSchema sc = (XmlSchema)ser.Deserialize(new System.Xml.XmlTextReader(s));

                // Add the table schema
                xs.XmlResolver = new System.Xml.XmlUrlResolver();
                xs.Add(sc);
            }
            return new XmlQualifiedName("LocatorTable", "http://www.zalletia.com/locatorhub");
        }
        #endregion

        /// <summary>
        /// Builds the columns once, then adds one DataTable row per result row in Rows order; Rows
        /// has to be non-null, as it is after ReadXml or the constructor that takes a column array.
        /// </summary>
        public System.Data.DataTable ToDataTable()
        {
            System.Data.DataTable tbl = new System.Data.DataTable();
            LocatorResultRow.AddDataColumns(this.Columns, tbl);
            foreach (LocatorResultRow r in this.Rows)
            {
                LocatorResultRow.AddRowData(tbl, r, this.Columns);
            }
            return tbl;
        }


    }
    
    /// <summary>
    /// Ordered columns plus a map from name to position, built once in the constructor; this class
    /// offers no way to add or remove columns, so the map stays in step with the list.
    /// </summary>
    public class LocatorColumnCollection : IEnumerable<LocatorColumn>
    {
        List<LocatorColumn> _Items;
        Dictionary<String, Int32> _ColumnLookup = new Dictionary<string, int>();


        /// <summary>
        /// A null array gives an empty collection. The array is copied into a new list, so later
        /// changes to the array do not reach this collection.
        /// </summary>
        public LocatorColumnCollection(LocatorColumn[] inColumns)
        {
            if (inColumns != null)
            {
                _Items = new List<LocatorColumn>(inColumns);
            }
            else
            {
                _Items = new List<LocatorColumn>();
            }
            CreateLookupDictionary();
        }

        /// <summary>
        /// Maps each name to its position: for columns A, B, C the map is A to 0, B to 1, C to 2.
        /// Dictionary.Add throws ArgumentException on a repeated name, and lookups are
        /// case-sensitive.
        /// </summary>
        private void CreateLookupDictionary()
        {
            _ColumnLookup = new Dictionary<string, int>();
            Int32 intCount = 0;
            foreach (LocatorColumn c in _Items)
            {
                _ColumnLookup.Add(c.ColumnName, intCount);
                intCount++;
            }
        }

        /// <summary>
        /// Returns -1 rather than throwing when the name is not present.
        /// </summary>
        public Int32 GetOrdinal(String ColumnName)
        {
            if (!_ColumnLookup.ContainsKey(ColumnName)) { return -1; }
            return _ColumnLookup[ColumnName];
        }

        public LocatorColumn this[Int32 index]
        {
            get { return _Items[index]; }
        }

        public LocatorColumn[] ToArray()
        {
            return _Items.ToArray();
        }

        public Int32 Count
        {
            get { return _Items.Count; }
        }

        #region IEnumerable<LocatorColumn> Members

        /// <summary>
        /// Yields the columns by index in list order, which is the same order as their ordinals.
        /// </summary>
        public IEnumerator<LocatorColumn> GetEnumerator()
        {
            for (Int32 i = 0; i < _Items.Count; i++)
            {
                yield return _Items[i];
            }            
        }

        #endregion

        #region IEnumerable Members

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        #endregion
        /// <summary>
        /// Tests to see if a column name appears in the collection
        /// </summary>
        public Boolean ColumnExists(String columnName)
        {
            Boolean found = false;
            // Positions start at 0, so any ordinal above -1 means the name was found.
            if (GetOrdinal(columnName) > -1)
            {
                found = true;
            }
            return found;
        }
    }
}
