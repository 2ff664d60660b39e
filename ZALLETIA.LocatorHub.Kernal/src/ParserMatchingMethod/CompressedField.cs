using ZALLETIA.LocatorHub.Client;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    /// <summary>
    /// Class representing a set of fields that have been compressed into a singular database column.
    /// </summary>
    public class CompressedField
    {
        /// <summary>
        /// Several typed field values are joined into one string with a delimiter, listed words are
        /// swapped for single control characters, and a trailing indicator character marks that a
        /// swap took place.
        /// </summary>
        private String _CompressedFieldName;
        private LocatorColumnType[] _Types;
        private String[] _ColumnNames;
        private String[] _ToValue;
        private String[] _FromValue;
        private List<String> _Names;
        /// <summary>
        /// Left as '\0' unless the SqlLite constructor runs, matching sDelimiter; Split on read
        /// must use the same character that compression writes.
        /// </summary>
        private char _Delimiter;
        private int _NumberOfFields;
        private StringBuilder _valueText = new StringBuilder(64);
        private StringBuilder _compressedString = new StringBuilder(512);

        /// <summary>
        /// Delimiter for databases of the 19 byte cypher format.
        /// </summary>
        private string sDelimiter = "\x0000";
        
        /// <summary>
        /// Character indicator which states that a field or record is cypher compressed.
        /// </summary>
        private char _CompressedIndicator = (char)1;
        
        /// <summary>
        /// String indicator which itself represents a single character that is a cypher for compression.
        /// </summary>
        private string _sCompressedIndicator = "\x0001";// char 1

        /// <summary>
        /// Main construct for a <see cref="CompressedField"/> which takes the names, types, and a compressed field name.        
        /// </summary>
        /// <param name="fieldNames"></param>
        /// <param name="types"></param>
        /// <param name="compressedFieldName"></param>
        public CompressedField(String[] fieldNames, LocatorColumnType[] types, String compressedFieldName)
        {
            _Types = types;
            _CompressedFieldName = compressedFieldName;
            _ColumnNames = fieldNames;
            _Names = new List<string>(_ColumnNames);
            _FromValue = SubstitutionList;
            SetupToValues();
        }

        /// <summary>
        /// General constructor for a ParserMatchingMethod.CompressedField.
        /// </summary>
        /// <param name="fieldNames"></param>
        /// <param name="types"></param>
        /// <param name="compressedFieldName"></param>
        /// <param name="inDatabaseType"></param>
        public CompressedField(String[] fieldNames, LocatorColumnType[] types, String compressedFieldName, string inDatabaseType)
        {
            _Types = types;
            _CompressedFieldName = compressedFieldName;
            _ColumnNames = fieldNames;
            _Names = new List<string>(_ColumnNames);
            _FromValue = SubstitutionList;

            // An exact, case-sensitive match; any other value gets the standard 20-token table.
            if (inDatabaseType == "SqlLite")
            {
                // Char 21 is the delimiter here, which is why this table stops at 19 tokens: the
                // standard table's 20th token is \x0015 and would clash with it. Token 1 is the
                // indicator, so tokens start at 2.
                _Delimiter = (char)21;
                sDelimiter = "\x0015";

                _CompressedIndicator = (char)1; 
                _sCompressedIndicator = "\x0001"; // char 1
            
                SetupToValuesLite();
            }
            else
            {
                SetupToValues();
            }
        }

        /// <summary>
        /// Assigns the substitution tokens which represent values to be compressed into the associated database cypher field.
        /// This is the SQLite variant which maps up to 19 single character cyphers to their associated string value.        
        /// </summary>
        private void SetupToValuesLite()
        {
            _NumberOfFields = _FromValue.Length;
            // The cap keeps the loops inside _ToValue; with a 20-word list the 20th word is never
            // substituted in this mode.
            if (_NumberOfFields > 19)
            {
                _NumberOfFields = 19;
            }

            _ToValue = new string[19];
            _ToValue[0] = "\x0002";
            _ToValue[1] = "\x0003";
            _ToValue[2] = "\x0004";
            _ToValue[3] = "\x0005";
            _ToValue[4] = "\x0006";
            _ToValue[5] = "\x0007";
            _ToValue[6] = "\x0008";

            _ToValue[7] = "\x0009"; //TAB
            _ToValue[8] = "\x000A"; //New Line
            _ToValue[9] = "\x000B"; //Vertical Tab
            _ToValue[10] = "\x000C"; //Page break
            _ToValue[11] = "\x000D";// carriag return

            _ToValue[12] = "\x000E";
            _ToValue[13] = "\x000F";
            _ToValue[14] = "\x0010";
            _ToValue[15] = "\x0011";
            _ToValue[16] = "\x0012";
            _ToValue[17] = "\x0013";
            _ToValue[18] = "\x0014";
        }

        /// <summary>
        /// Assigns the substitution tokens which represent values to be compressed into the associated database cypher field.
        /// This is the standard method which maps up to 20 single character cyphers to their associated string value.        
        /// </summary>
        private void SetupToValues()
        {
            // A shorter list uses only that many tokens; with zero words nothing is swapped and
            // the indicator is never written.
            _NumberOfFields = _FromValue.Length;
            if (_NumberOfFields > 20)
            {
                _NumberOfFields = 20;
            }

            _ToValue = new string[20];
            _ToValue[0] = "\x0002";
            _ToValue[1] = "\x0003";
            _ToValue[2] = "\x0004";
            _ToValue[3] = "\x0005";
            _ToValue[4] = "\x0006";
            _ToValue[5] = "\x0007";
            _ToValue[6] = "\x0008";
                        
            _ToValue[7]  = "\x0009"; //TAB
            _ToValue[8]  = "\x000A"; //New Line
            _ToValue[9]  = "\x000B"; //Vertical Tab
            _ToValue[10] = "\x000C"; //Page break
            _ToValue[11] = "\x000D"; // carriag return
            
            _ToValue[12] = "\x000E";
            _ToValue[13] = "\x000F";
            _ToValue[14] = "\x0010";
            _ToValue[15] = "\x0011";
            _ToValue[16] = "\x0012";
            _ToValue[17] = "\x0013";
            _ToValue[18] = "\x0014";            
            _ToValue[19] = "\x0015";
        }        

        /// <summary>
        /// Property which returns the substitution values which exist to represent a range of entity types.
        /// The base class defines none.        
        /// </summary>
        protected virtual String[] SubstitutionList
        {
            // An empty list gives _NumberOfFields = 0, so the base class only joins and splits.
            get { return new String[0]; }
        }

        public Boolean IsCompressedField(String fieldName)
        {
            // List.Contains compares names ordinally and case-sensitively.
            return _Names.Contains(fieldName);
        }

        public String CompressedFieldName
        {
            get { return _CompressedFieldName; }
        }

        public Dictionary<String, Object> ExtractFieldValues(String compressedField)
        {
            Dictionary<String, Object> colCompressedFieldValues = new Dictionary<String, Object>();

            char CompressedIndicator;
            int iCompressedStringLength = 0;
            // The instance buffer is reused by every call, so one instance must not serve two
            // calls at the same time.
            _compressedString.Length = 0;
            _compressedString.Append(compressedField);

            iCompressedStringLength = _compressedString.Length;
            // Input must be at least one character; an empty value makes this index -1 and throws.
            CompressedIndicator = _compressedString[iCompressedStringLength - 1];

            if (CompressedIndicator == _CompressedIndicator) //sets the string back to the original format for uncompression
            {
                // The indicator becomes a delimiter, adding one empty trailing column, which is
                // ignored because only _ColumnNames.Length columns are read. Example with
                // String fields: "12 HIGH \x0002\0LEEDS\x0001" becomes "12 HIGH
                // ROAD\0LEEDS\0" and splits to "12 HIGH ROAD", "LEEDS", "".
                _compressedString[iCompressedStringLength - 1] = _Delimiter;
                
                for (int cypherIndex = 0; cypherIndex < _NumberOfFields; cypherIndex++) //replaces all the cyphers with a string for uncompression
                {
                    _compressedString.Replace(_ToValue[cypherIndex], _FromValue[cypherIndex]);
                } 
            } //perform decompression where appropriate
            
            // Field values must not contain the delimiter, the indicator or any token character,
            // since those are read back as structure; fewer parts than column names throws
            // IndexOutOfRangeException.
            String[] Columns = _compressedString.ToString().Split(_Delimiter);

            for (int iColLoop = 0; iColLoop < _ColumnNames.Length; iColLoop++)
            {
                colCompressedFieldValues.Add(_ColumnNames[iColLoop], CastStringToType(Columns[iColLoop], _Types[iColLoop]));
            }

            return colCompressedFieldValues; 
        } 

        /// <summary>
        /// The method that takes a string and with the LocatorColumnType returns the object cast to this concrete type.
        /// </summary>
        /// <param name="textString"></param>
        /// <param name="locatorColumnType"></param>
        /// <returns></returns>
        Object CastStringToType(String textString, LocatorColumnType locatorColumnType)
        {
            // If the type is a DateTime we have to use a long value to set it from the string uintil we find a better way.
            if (String.IsNullOrEmpty(textString) && locatorColumnType != LocatorColumnType.String)
            {
                return DBNull.Value;
            }

            // Parse!
            switch (locatorColumnType)
            {
                case LocatorColumnType.DateTime:
                    return new DateTime(Convert.ToInt64(textString));
                case LocatorColumnType.Boolean:
                    return textString == "1" ? true : false;
                case LocatorColumnType.Byte:
                    return Convert.ToByte(Convert.ToInt32(textString));
                case LocatorColumnType.Char:
                    return textString[0];
                case LocatorColumnType.Decimal:
                    return Convert.ToDecimal(textString);
                case LocatorColumnType.Double:
                    return Convert.ToDouble(textString);
                case LocatorColumnType.Integer:
                    return Convert.ToInt32(textString);
                case LocatorColumnType.Text:
                case LocatorColumnType.String:
                    return textString;
                default:
                    return DBNull.Value;
            }
        }

        /// <summary>
        /// Takes a compressed string and returns the list of associated fields.
        /// </summary>
        /// <param name="compressedField"></param>
        /// <returns></returns>
        public List<Object> ExtractFieldValuesAsList(String compressedField)
        {
            // Same decoding as ExtractFieldValues, but values are returned by column position
            // instead of by name.
            List<Object> colCompressedFieldValues = new List<Object>();

            char CompressedIndicator;
            int iCompressedStringLength = 0;
            _compressedString.Length = 0;
            _compressedString.Append(compressedField);

            iCompressedStringLength = _compressedString.Length;
            CompressedIndicator = _compressedString[iCompressedStringLength - 1];

            if (CompressedIndicator == _CompressedIndicator)
            {
                _compressedString[iCompressedStringLength - 1] = _Delimiter;

                for (int cypherIndex = 0; cypherIndex < _NumberOfFields; cypherIndex++) //replaces all the cyphers with their string value for uncompression
                {
                    _compressedString.Replace(_ToValue[cypherIndex], _FromValue[cypherIndex]);
                }
            }

            String[] Columns = _compressedString.ToString().Split(_Delimiter);

            for (int iColLoop = 0; iColLoop < _ColumnNames.Length; iColLoop++)
            {
                colCompressedFieldValues.Add(CastStringToType(Columns[iColLoop], _Types[iColLoop]));
            }

            return colCompressedFieldValues;
        }

        /// <summary>
        /// Values are matched to _Types by position, so there must be no more values than types.
        /// DBNull, an unlisted type or an empty String value leaves an empty slot between
        /// delimiters.
        /// </summary>
        public String CompressFieldvalues(Object[] fieldValues)
        {
            int iCurrentStringLength = 0;
            int iCompressedStringLength = 0;
            _compressedString.Length = 0;
            
            //builds the data string
            for (int iValueLoop = 0; iValueLoop < fieldValues.Length; iValueLoop++)
            {
                if (iValueLoop != 0)
                {
                    // A delimiter goes before every value but the first, so n values give n-1
                    // delimiters.
                    _compressedString.Append(sDelimiter); //its the delimiter!
                }
                if (fieldValues[iValueLoop] != DBNull.Value)
                {
                    switch (_Types[iValueLoop])
                    {
                        case LocatorColumnType.DateTime:
                            _compressedString.Append(Convert.ToDateTime(fieldValues[iValueLoop]).Ticks.ToString());
                            continue;
                        case LocatorColumnType.Boolean:
                            _compressedString.Append(Convert.ToBoolean(fieldValues[iValueLoop]) ? "1" : "0");
                            continue;
                        case LocatorColumnType.Byte:
                            // The value must be a boxed byte; unboxing a boxed int here throws
                            // InvalidCastException.
                            _compressedString.Append(Convert.ToInt32((byte)fieldValues[iValueLoop]));
                            continue;
                        case LocatorColumnType.Text:
                        case LocatorColumnType.Char:
                            _compressedString.Append(Convert.ToString(fieldValues[iValueLoop]));
                            continue;
                        case LocatorColumnType.Decimal:
                            _compressedString.Append(Convert.ToDecimal(fieldValues[iValueLoop]).ToString());
                            continue;
                        case LocatorColumnType.Double:
                            _compressedString.Append(Convert.ToDouble(fieldValues[iValueLoop]).ToString());
                            continue;
                        case LocatorColumnType.Integer:
                            _compressedString.Append(Convert.ToInt32(fieldValues[iValueLoop]).ToString());
                            continue;
                        case LocatorColumnType.String:
                            break;
                        default:
                            continue;
                    }
                    if (!String.IsNullOrEmpty(fieldValues[iValueLoop].ToString()))
                    {
                        _compressedString.Append(fieldValues[iValueLoop].ToString());
                    }
                }
            }

            iCurrentStringLength = _compressedString.Length;

            //replaces value parts with cyphers
            for (int cypherIndex = 0; cypherIndex < _NumberOfFields; cypherIndex++)
            {
                // Matching is case-sensitive and ignores word boundaries, so "BROADWAY" becomes
                // "B" + the ROAD token + "WAY", while "Road" is left as it is.
                _compressedString.Replace(_FromValue[cypherIndex], _ToValue[cypherIndex]);
            }

            iCompressedStringLength = _compressedString.Length;
            // Every word is longer than its one-character token, so any swap shortens the string.
            // Example: "12 HIGH ROAD" (12 chars) becomes "12 HIGH \x0002" (9 chars), so the
            // indicator is appended.
            if (iCompressedStringLength != iCurrentStringLength)
            {
                _compressedString.Append(_sCompressedIndicator);
            }

            return _compressedString.ToString();
        } 
    }
}
