/*
 * Holds the description of one table column and renders it as a column clause of SQL DDL in the
 * dialect of Oracle, SQL Server or SQLite. DatabaseStructuredForm picks the dialect from the
 * connection's type. Each dialect method starts with the quoted column name, appends a type
 * keyword chosen by a switch on the data type, and then appends NULL or NOT NULL. A value of -1 in
 * length or precision selects an unbounded or default form where the dialect has one. The
 * properties are plain mutable fields with no validation, so the text reflects whatever values are
 * set at the moment of the call.
 */
namespace ZALLETIA.LocatorHub.Framework.Connectivity
{
	public class DataColumnDefinition
	{
		/// <summary>
		/// Values are stored as given. Length, precision and scale are read only for the data types
		/// whose dialect form needs them, so the other values can be anything.
		/// </summary>
		public DataColumnDefinition(bool isNullable, string columnName, DataType columnDatatype, int columnLength, int columnPrecision, int columnScale, string identitySequenceName)
		{
			_IsNullable = isNullable;
			_Precision = columnPrecision;
			_Scale = columnScale;
			_ColumnLength = columnLength;
			_ColumnName = columnName;
			_DataType = columnDatatype;
			_IdentityColumnSequenceName = identitySequenceName;
		}

		private bool _IsNullable;
		public bool IsNullable {
			get { return _IsNullable; }
			set { _IsNullable = value; }
		}

		private string _ColumnName;
		public string ColumnName {
			get { return _ColumnName; }
			set { _ColumnName = value; }
		}

		private DataType _DataType;
		public DataType ColumnDataType {
			get { return _DataType; }
			set { _DataType = value; }
		}

		private int _ColumnLength;
		public int ColumnLength {
			get { return _ColumnLength; }
			set { _ColumnLength = value; }
		}

		private int _Precision;
		public int Precision {
			get { return _Precision; }
			set { _Precision = value; }
		}

		private int _Scale;
		public int Scale {
			get { return _Scale; }
			set { _Scale = value; }
		}

		private string _IdentityColumnSequenceName;
		/// <summary>
		/// Name of the Oracle Sequence if this is an Identity column
		/// </summary>
		public string IdentityColumnSequenceName {
			get { return _IdentityColumnSequenceName; }
			set { _IdentityColumnSequenceName = value; }
		}

		/// <summary>
		/// An unrecognised connection type yields an empty string rather than an exception, so the
		/// caller gets no column clause at all.
		/// </summary>
		internal string DatabaseStructuredForm(DataConnection dataConnection)
		{
			switch (dataConnection.TypeOfConnection) {
				case ConnectionType.Oracle:
					return OracleDatabaseStructuredForm();
				case ConnectionType.SqlServer:
					return SqlServerDatabaseStructuredForm();
                case ConnectionType.SqlLite:
                    return SqlLiteDatabaseStructuredForm();
				default:
					return "";
			}
		}
		internal string SqlServerDatabaseStructuredForm()
		{
			string retVal = "[" + _ColumnName + "] ";

			// A data type not matched by any case adds no type text, which leaves only the name
			// and the nullability.
			switch (_DataType) {
				case DataType.sqlBlob:
					// -1 asks for the unbounded form, while a length of 500 gives VARBINARY(500).
					if (_ColumnLength == -1) {
						retVal += "VARBINARY(MAX)";
					} else {
						retVal = retVal + "VARBINARY(" + _ColumnLength.ToString() + ")";
					}
					break;
				case DataType.sqlDecimal:
					// Precision 10 and scale 2 give NUMERIC(10,2). Both values are always written,
					// so they must be set for decimals.
					retVal += "NUMERIC(" + _Precision.ToString() + "," + _Scale.ToString() + ")";
					break;
				case DataType.sqlFloat:
					retVal += "REAL";
					break;
				case DataType.sqlIdentity:
					// The SQL Server identity starts at 1 and steps by 1.
					retVal += "INT IDENTITY(1,1)";
					break;
				case DataType.sqlInt:
					retVal += "INT";
					break;
				case DataType.sqlVarchar:
					retVal = retVal + "VARCHAR(" + _ColumnLength.ToString() + ")";
					break;
				case DataType.sqlUnicodeVarchar:
					retVal = retVal + "NVARCHAR(" + _ColumnLength.ToString() + ")";
					break;
				case DataType.sqlDate:
					retVal += "DATETIME";
					break;
			}

			// Nullability is appended for every type, identity included, so an identity column
			// should be built with isNullable false.
			if (_IsNullable) {
				retVal += " NULL";
			} else {
				retVal += " NOT NULL";
			}
			return retVal;
		}
		internal string OracleDatabaseStructuredForm()
		{
			// Oracle treats double-quoted identifiers as case-sensitive, so the name must match
			// exactly in later queries.
			string retVal = "\"" + _ColumnName + "\" ";

			switch (_DataType) {
				case DataType.sqlBlob:
					retVal += "BLOB";
					break;
				case DataType.sqlDecimal:
					retVal += "NUMBER(" + _Precision.ToString() + "," + _Scale.ToString() + ")";
					break;
				case DataType.sqlFloat:
					// -1 gives plain NUMBER. Precision 12 with scale 4 gives NUMBER(12,4). A set
					// precision with scale 0 falls to the last branch, so the precision is dropped
					// and plain NUMBER is written.
					if (_Precision == -1) {
						retVal += "NUMBER";
					} else if (_Scale > 0) {
						retVal += "NUMBER(" + _Precision.ToString() + "," + _Scale.ToString() + ")";
					} else {
						retVal = retVal + "NUMBER";
					}
					break;
				case DataType.sqlIdentity:
					// The Oracle identity form is only a numeric type, with no auto-increment
					// clause in this text. -1 gives NUMBER(38), while precision 9 gives NUMBER(9).
					if (_Precision == -1) {
						retVal += "NUMBER(38)";
					} else {
						retVal = retVal + "NUMBER(" + _Precision.ToString() + ")";
					}
					break;
				case DataType.sqlInt:
					// Integers use the same precision rule as identity columns: -1 gives
					// NUMBER(38).
					if (_Precision == -1) {
						retVal += "NUMBER(38)";
					} else {
						retVal = retVal + "NUMBER(" + _Precision.ToString() + ")";
					}
					break;
				case DataType.sqlVarchar:
					retVal = retVal + "VARCHAR2(" + _ColumnLength.ToString() + ")";
					break;
				case DataType.sqlUnicodeVarchar:
					retVal = retVal + "NVARCHAR2(" + _ColumnLength.ToString() + ")";
					break;
				case DataType.sqlDate:
					retVal += "DATE";
					break;
			}
			// Reads the property rather than the field, but both hold the same value.
			if (this.IsNullable) {
				retVal += " NULL";
			} else {
				retVal += " NOT NULL";
			}
			return retVal;
		}

		internal string SqlLiteDatabaseStructuredForm()
        {
            string retVal = "[" + _ColumnName + "] ";

            switch (_DataType)
            {
                case DataType.sqlBlob:
                    // Both branches write BLOB because the SQLite type carries no size, so the
                    // length has no effect here.
                    if (_ColumnLength == -1)
                    {
                        retVal += "BLOB";
                    }
                    else
                    {
                        retVal += "BLOB";
                    }
                    break;
                case DataType.sqlDecimal:
                    // Precision and scale are not written for SQLite, since NUMERIC there is a
                    // type affinity without bounds.
                    retVal += "NUMERIC";
                    break;
                case DataType.sqlFloat:
                    retVal += "FLOAT";
                    break;
                case DataType.sqlIdentity:
                    // SQLite permits AUTOINCREMENT only on an INTEGER PRIMARY KEY column, so this
                    // clause also makes the column the table's primary key.
                    retVal += "INTEGER PRIMARY KEY AUTOINCREMENT";
                    break;
                case DataType.sqlInt:
                    retVal += "INTEGER";
                    break;
                case DataType.sqlVarchar:
                    // COLLATE BINARY makes comparisons byte-wise and case-sensitive. SQLite does
                    // not enforce the declared length.
                    retVal = retVal + "VARCHAR(" + _ColumnLength.ToString() + ") COLLATE BINARY";
                    break;
                case DataType.sqlUnicodeVarchar:
                    retVal = retVal + "NVARCHAR(" + _ColumnLength.ToString() + ") COLLATE BINARY";
                    break;
                case DataType.sqlDate:
                    retVal += "DATETIME";
                    break;
            }

            // NOT NULL is appended even after the AUTOINCREMENT clause.
            if (_IsNullable)
            {
                retVal += " NULL";
            }
            else
            {
                retVal += " NOT NULL";
            }
            return retVal;
		}
    }
}
