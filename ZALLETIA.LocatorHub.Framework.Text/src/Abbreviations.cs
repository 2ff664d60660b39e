using System.Collections.Generic;
using System.Text;

namespace ZALLETIA.LocatorHub.Framework.Text
{
    /// <summary>
    /// Holds abbreviation pairs. Each pair maps a full word (From) to its short form (To), and the
    /// pairs are used to expand a query into every mix of full and short words.
    /// </summary>
    public class Abbreviations
    {
        //-----------------------------------------------------------------------------------------
        #region Member variables and constructors
        private List<Abbreviation> _Abbreviations = new List<Abbreviation>();

        public Abbreviations()
        {
        }

        /// <summary>
        /// Reads every A element below the node. The "to" attribute becomes To, and the "from"
        /// attribute becomes From. A comma-separated "from" list gives one pair per item, all
        /// sharing the same To.
        /// </summary>
        public Abbreviations(System.Xml.XmlNode inNode)
        {
            string ToValue;
            string FromValue;
            string[] FromArr;
            int i;

            System.Xml.XmlNodeList Substitutions = inNode.SelectNodes(".//A");
            foreach (System.Xml.XmlNode Substitution in Substitutions)
            {
                ToValue = "";
                FromValue = "";

                // Either attribute missing throws here, because GetNamedItem returns null.
                ToValue = Substitution.Attributes.GetNamedItem("from").InnerText;
                FromValue = Substitution.Attributes.GetNamedItem("to").InnerText;
                FromArr = ToValue.Split(',');
                if (FromArr.Length == 1)
                {
                    _Abbreviations.Add(new Abbreviation(FromValue, ToValue));
                }
                if (FromArr.Length > 1)
                {
                    for (i = 0; i < FromArr.Length; i++)
                    {
                        _Abbreviations.Add(new Abbreviation(FromValue, FromArr[i]));
                    }
                }
            }
        }

        /// <summary>
        /// Streams the file and takes each A element, matching attribute names case-insensitively.
        /// The mapping matches the XmlNode constructor: TO gives To, FROM gives From, and a comma
        /// list in FROM gives one pair per item.
        /// </summary>
        public Abbreviations(string xmlFilePath)
        {
            string ToValue = "";
            string FromValue = "";
            string[] FromArr;

            System.Xml.XmlTextReader textReader = new System.Xml.XmlTextReader(xmlFilePath);
            while (textReader.Read())
            {
                int i;

                System.Xml.XmlNodeType nType = textReader.NodeType;
                if (nType == System.Xml.XmlNodeType.Element && textReader.Name.ToUpper().Equals("A"))
                {
                    while (textReader.MoveToNextAttribute())
                    {
                        switch (textReader.Name.ToUpper())
                        {
                            case "TO":
                                ToValue = textReader.Value;
                                break;

                            case "FROM":
                                FromValue = textReader.Value;
                                break;
                        }
                    }
                    // Splitting an empty string still yields one item, so an element with no FROM
                    // adds one pair with an empty From.
                    FromArr = FromValue.Split(',');
                    if (FromArr.Length == 1)
                    {
                        _Abbreviations.Add(new Abbreviation(ToValue, FromValue));
                    }
                    if (FromArr.Length > 1)
                    {
                        for (i = 0; i < FromArr.Length; i++)
                        {
                            _Abbreviations.Add(new Abbreviation(ToValue, FromArr[i]));
                        }
                    }
                }
            }
            textReader.Close();
            textReader = null;
        }

        /// <summary>
        /// Writes one A element per distinct To value. Its From values are joined with commas,
        /// which the loaders split back into separate pairs. For example, (St, Street) and (St,
        /// Saint) become to="St" from="Saint,Street".
        /// </summary>
        public void Save(string xmlFilePath)
        {
            string ToValue = "";
            string FromValue = "";

            int nPos;
            string[] values = new string[_Abbreviations.Count];
            for (int i = 0; i < _Abbreviations.Count; i++)
            {
                // Both parts are trimmed, and the "~" marks the split point below. A To value that
                // itself contains "~" would be cut at the wrong place.
                values[i] = _Abbreviations[i].To.Trim() + "~" + _Abbreviations[i].From.Trim();
            }
            // Sorting keeps the From values within each comma list in ordinal order.
            System.Array.Sort(values);
            System.Collections.Generic.Dictionary<string, string> abbrevs = new System.Collections.Generic.Dictionary<string, string>();
            for (int i = 0; i < values.Length; i++)
            {
                nPos = values[i].IndexOf('~');
                ToValue = values[i].Substring(0, nPos);
                FromValue = values[i].Substring(nPos + 1);
                if (abbrevs.ContainsKey(ToValue))
                {
                    string existing = abbrevs[ToValue];
                    abbrevs[ToValue] = existing + "," + FromValue;
                }
                else
                {
                    abbrevs.Add(ToValue, FromValue);
                }
            }

            System.Xml.XmlTextWriter xmlDoc = new System.Xml.XmlTextWriter(xmlFilePath, null);
            xmlDoc.Formatting = System.Xml.Formatting.Indented;

            xmlDoc.WriteStartDocument();
            xmlDoc.WriteStartElement("ABBREVS");

            foreach (var pair in abbrevs)
            {
                xmlDoc.WriteStartElement("A");

                xmlDoc.WriteAttributeString("to", pair.Key);
                xmlDoc.WriteAttributeString("from", pair.Value);

                xmlDoc.WriteEndElement();
            }

            xmlDoc.WriteEndElement();
            xmlDoc.WriteEndDocument();
            xmlDoc.Flush();

            xmlDoc.Close();
        }

        public void Add(Abbreviation inAbbrev)
        {
            _Abbreviations.Add(inAbbrev);
        }

        public void Remove(Abbreviation inAbbrev)
        {
            _Abbreviations.Remove(inAbbrev);
        }

        public void RemoveAt(int index)
        {
            _Abbreviations.RemoveAt(index);
        }

        public void Clear()
        {
            _Abbreviations = new List<Abbreviation>();
        }

        public Abbreviation this[int index]
        {
            get { return _Abbreviations[index]; }
        }

        public int Count()
        {
            return _Abbreviations.Count;
        }

        #endregion

        #region "Query Expansion Methods" 
        ///-----------------------------------------------------------------------------------------
        ///<summary>
        /// This method uses a series of nested loops to generate a cartesian list of all the 
        /// different combinations of the original input tokens and their abbreviated forms held
        /// within the _Abbreviations collection 
        /// <code><para>
        /// </para></code>
        /// </summary>
        /// <param name="queryText">The original query text that you wish to generate all the
        /// different possible combinations from. For example if you had a registered abbreviation
        /// entry of Soc for Socialist, entering the query 'Socialist Worker Manchester' would return
        /// all combinations of the query text - 'Socialist Worker Manchester' + 'Soc Worker Manchester'
        ///</param>
        ///
        public List<string> GenerateSubstitutedVariations(string queryText)
        {
            // Tokens are split on single spaces only, so doubled spaces produce empty tokens. An
            // empty query gives one empty token and returns a list holding one empty string.
            string[] tokens = queryText.Split(' ');
            // Column 0 holds the original token, and columns 1 to 9 hold its substitutes. A token
            // with more than nine matching abbreviations overflows the array and throws.
            string[,] tokensAndSubstitutes = new string[tokens.Length, 10];
            int[] columnMax = new int[tokens.Length];
            int[] currentIndex = new int[tokens.Length];
            for (int ccurrentToken = 0; ccurrentToken < tokens.Length; ccurrentToken++)
            {
                // Every token except the last carries a trailing space, so concatenating one cell
                // per row rebuilds a single-spaced string with no trailing space.
                if (ccurrentToken != tokens.Length - 1)
                {
                    tokensAndSubstitutes[ccurrentToken, 0] = tokens[ccurrentToken] + " ";
                }
                else
                {
                    tokensAndSubstitutes[ccurrentToken, 0] = tokens[ccurrentToken];
                }
                columnMax[ccurrentToken] = 1;
                for (int cAbbrev = 0; cAbbrev < _Abbreviations.Count; cAbbrev++)
                {
                    // Matching is exact and case-sensitive against the whole token. Every matching
                    // pair adds a column, including duplicate pairs.
                    if (_Abbreviations[cAbbrev].From == tokens[ccurrentToken])
                    {
                        //If the token that we are operating on is not the last token in the array then
                        //add a whitespace + the substituted word to that token position in the 2d array

                        if (ccurrentToken != tokens.Length - 1)
                        {
                            tokensAndSubstitutes[ccurrentToken, columnMax[ccurrentToken]] = (_Abbreviations[cAbbrev].To + " ");
                        }
                        else
                        {
                            tokensAndSubstitutes[ccurrentToken,columnMax[ccurrentToken]] = (_Abbreviations[cAbbrev].To);
                        }
                        columnMax[ccurrentToken]++;
                    }
                }
            }

            // The first string built is always the unchanged query, because every index starts at
            // 0.
            StringBuilder sb = new StringBuilder(256);
            List<string> sl = new List<string>();

            for (int cindex = 0; cindex < tokens.Length; cindex++)
            {
                currentIndex[cindex] = 0;
            }
            sb.Length = 0;

            //reset the StringBuilder , loop through all tokens and concatenate current index to get 
            //original string minus abbreviations
            for (int cToken = 0; cToken < tokens.Length; cToken++)
            {
                sb.Append(tokensAndSubstitutes[cToken, currentIndex[cToken]]);
            }
            sl.Add(sb.ToString());

            //match the column for the last index set on each row to the length of the array
            int lastColumn = tokens.Length - 1;

            //perform the similar functionality for each combination of tokens and substitutes. If the method returns
            //true then ample combinations are available so construct the current string and add to the string list
            while (GetNextIteration(ref lastColumn, ref columnMax, ref currentIndex) == true)
            {
                sb.Length = 0;

                for (int cToken = 0; cToken < tokens.Length; cToken++)
                {
                    sb.Append(tokensAndSubstitutes[cToken, currentIndex[cToken]]);
                }

                sl.Add(sb.ToString());
            }

            return sl;
        }

        ///<summary>
        /// The GetNextIteration(ref int lastColumn, ref int[] columnMax,ref int[] currentIndex) 
        /// method determines if there was a valid alternative in the list. 
        /// Inspects the current index and column max to determine if the next column for the last 
        /// column is valid. 
        /// <code>  <para>
        /// Parameters:
        /// </para>
        /// <para> 
        /// 1. lastColum - indicates what column the current iteration is on 
        /// </para>
        /// <para> 
        /// 2. columnMax - an array of all the column maximums eg the times each column has been iterated over too far
        /// </para>
        /// <para> 
        /// 3. currentIndex - the current postion within the collection 
        /// </para></code>
        /// </summary>
        private bool GetNextIteration(ref int lastColumn, ref int[] columnMax, ref int[] currentIndex)
        {
            if ((currentIndex[lastColumn] + 1) < columnMax[lastColumn])
            {
                currentIndex[lastColumn]++;
                return true;
            }

            currentIndex[lastColumn] = 0;

            for (int lastRow = (lastColumn - 1); lastRow > -1; lastRow--)
            {
                if ((currentIndex[lastRow] + 1) < columnMax[lastRow])
                {
                    currentIndex[lastRow]++;
                    return true;
                }
                currentIndex[lastRow] = 0;
            }
            return false;
        }
        #endregion
    }
}
