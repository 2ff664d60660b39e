using System.Collections.Generic;
using System.Data;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    /// <summary>
    /// This class implements complex ID creation from a given row and matched text. If providing
    /// a fixed id field this class is not required.
    /// </summary>
    public class ComplexIdFieldGenerate
    {
        private string[] _Parsed;
        private string[] _IdFields;
        private string _Prefix;

        /// <summary>
        /// Constructor of a complex field ID generate
        /// </summary>
        /// <param name="inIdFields">Fields to append to the found id</param>
        /// <param name="inParsedFieldText">Parsed fields to append to the found id</param>
        /// <param name="inPrefix">Prefixed to add to the begining of the found id</param>
        public ComplexIdFieldGenerate(string[] inIdFields, string[] inParsedFieldText, string inPrefix)
        {
            _Parsed = inParsedFieldText;
            _IdFields = inIdFields;
            _Prefix = inPrefix;
        }

        /// <summary>
        /// Sets a given id
        /// </summary>
        /// <param name="inRow"></param>
        /// <param name="parsedFieldText"></param>
        /// <returns></returns>
        public virtual string GenerateId(DataRow inRow, Dictionary<string, string> parsedFieldText)
        {
            // Each id field and each parsed field present adds a ":"-led segment, e.g. prefix "R",
            // fields 12 and 7, parsed "4" gives "R:12:7:4".
            string OutId = "";
            foreach (string Field in _IdFields)
            {
                // A missing column in the row throws here; DBNull values become an empty segment,
                // so "R" with one null field gives "R:".
                OutId += ":" + inRow[Field].ToString();
            }
            foreach (string Field in _Parsed)
            {
                // Parsed fields absent from the dictionary are skipped, so the same row can give
                // ids of different lengths depending on what the parser matched.
                if (parsedFieldText.ContainsKey(Field))
                {
                    OutId += ":" + parsedFieldText[Field];
                }
            }
            return _Prefix + OutId;
        }
    }
}
