using System;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod;

namespace ZALLETIA.LocatorHub.Kernal.CompressedFields
{
	/// <summary>
    /// Class representing the default internal compression for a character field, which uses cypher substitution of common address words.
    /// </summary>
    public class DefaultCompressedField : CompressedField
    {
        /// <summary>
        /// Fixed value for database partition size to avoid constant on-the-fly recalculation.
        /// </summary>
        public const int PartitionSize = 4000000;

        /// <summary>
        /// Construct a Locator.Database.DefaultCompressedField with the specified field and compression name.
        /// </summary>
        /// <param name="fieldnames">An array of strings representing the field names.</param>
        /// <param name="types">An array of strings representing the field types.</param>
        /// <param name="inCompressedFieldName">A string representing the compressed field name.</param>
        public DefaultCompressedField(String[] fieldnames, LocatorColumnType[] types, String inCompressedFieldName) 
            : base (fieldnames, types, inCompressedFieldName) {}

        /// <summary>
        /// Construct a Locator.Database.DefaultCompressedField with the specified field and compression name.
        /// </summary>
        /// <param name="fieldnames">An array of strings representing the field names.</param>
        /// <param name="types">An array of strings representing the field types.</param>
        /// <param name="inCompressedFieldName">A string representing the compressed field name.</param>
        public DefaultCompressedField(String[] fieldnames, LocatorColumnType[] types, String inCompressedFieldName, string inDatabaseType)
            : base(fieldnames, types, inCompressedFieldName, inDatabaseType) { }

        /// <summary>
        /// Protected override method returning back the default 20 factors of cypher subsitituion for this database type.
        /// </summary>
        protected override String[] SubstitutionList
        {
            get
            {
                // A word's index picks its token character (index i maps to char i+2), so
                // reordering or replacing a word changes how stored values decode. Under SqlLite
                // only the first 19 are used, leaving GROVE as plain text.
                String[] factors = new String[20];
                factors[0] = "ROAD";
                factors[1] = "STREET";
                factors[2] = "AVENUE";
                factors[3] = "LONDON";
                factors[4] = "CLOSE";
                factors[5] = "DRIVE";

                factors[6] = "FLAT";
                factors[7] = "COURT";
                factors[8] = "LANE";


                factors[9] = "CRESCENT";
                factors[10] = "HOUSE";
                factors[11] = "MANCHESTER";
                factors[12] = "BIRMINGHAM";
                factors[13] = "GARDENS";

                factors[14] = "GLASGOW";
                factors[15] = "PARK";
                factors[16] = "NOTTINGHAM";
                factors[17] = "LIVERPOOL";
                factors[18] = "PLACE";


                factors[19] = "GROVE";

                return factors;
            }
        }
    }
}
