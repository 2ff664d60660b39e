using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;

namespace ZALLETIA.LocatorHub.Framework.Text
{
    // The CSV class processes reads comma delimited text files into strings and rows.
    public static class CSV
    {
        //-----------------------------------------------------------------------------------------
        #region extractions & text processing methods

        public static string[] ExtractColumnNames(StreamReader streamReader, string textQualifier, string columnSeparator)
        {
            /* Expects a string to prefix every column - default ' and , which is standard Excel CSV format
             * (On the way out when exporting it should quote text fields and replace commas with spaces)
             * It will return one column for each entry in the first row. 
             * No quotes need to be used if the field does not contain column separator chars, but it doesn't
             * hurt to use them anyway - it will still work */
            List<string> tempColumnNames = new List<string>();
            // An empty stream returns an empty array. Names are trimmed and upper-cased, so header
            // lookups must use upper case.
            string[] columnNames;

            var firstRow = streamReader.ReadLine();
           
            if (firstRow != null)
            {
                columnNames = ExtractRowColumnValues(Convert.ToString(firstRow), textQualifier, columnSeparator);
                foreach (string columnName in columnNames)
                {
                    tempColumnNames.Add(columnName.Trim().ToUpper());
                }
            }

            return tempColumnNames.ToArray();
        }

        // Converts a comma seperated string into an array using a temporary string delimiter character.
        public static string[] ExtractRowColumnValues(string row, string textQualifier, string columnSeparator)
        {
            // The row is rebuilt with a placeholder character in place of each real separator, and
            // then split on that placeholder. The first character from this list that does not
            // appear in the row is chosen.
            char[] splitChars = { '|', '¬', '~', '#', '@', '{', '}', '^', '£', '!', '[', ']', '*', '%' };
            char splitChar = '|';
            bool found = false;
            foreach (char ch in splitChars)
            {
                if (row.IndexOf(ch) < 0)
                {
                    splitChar = ch;
                    found = true;
                    break;
                }
            }
            // A row that contains every candidate character cannot be split and throws.
            if (!found)
                throw new Exception("No free splitChar match. Update the list char[] splitChar list to include additional characters to avoid this in the future.");

            // Used to construct a string if text qualifiers are found and replacements are made.
            StringBuilder resultBuffer = new StringBuilder();
            // Append separator to either end of the row to manage start and end columns.
            string tempRow = columnSeparator + row + columnSeparator;
            // Replace all doubled text texqualifiers with single texqualifiers.
            for (string doubleQualifier = string.Format("{0}{1}{1}{0}", columnSeparator, textQualifier); tempRow.IndexOf(doubleQualifier) >= 0; tempRow = tempRow.Replace(doubleQualifier, columnSeparator + columnSeparator))
                ;

            // Strip outer separators
            tempRow = tempRow.Substring(columnSeparator.Length, tempRow.Length - (columnSeparator.Length * 2));

            // Worked example: a,"b,c",d becomes a|b,c|d, which splits to [a, b,c, d]. The comma
            // inside the quotes survives because quoted text is copied without replacement.
            while (tempRow.Length > 0)
            {
                int textQualifierPos = tempRow.IndexOf(textQualifier);
                int columnSeparatorPos = tempRow.IndexOf(columnSeparator);
                // No text qualifiers found. Replace and finish.
                if (textQualifierPos == -1)
                {
                    resultBuffer.Append(tempRow.Replace(columnSeparator, splitChar.ToString()).Trim());
                    tempRow = string.Empty;
                    break;
                }
                // Text qualifier is next.
                else if ((textQualifierPos < columnSeparatorPos) | (columnSeparatorPos == -1))
                {
                    if (textQualifierPos > 0)
                        resultBuffer.Append(tempRow.Substring(0, textQualifierPos).Trim());

                    // Doubled text qualifier
                    if (tempRow.Substring(textQualifierPos + textQualifier.Length, textQualifier.Length) == textQualifier)
                    {
                        resultBuffer.Append(textQualifier);
                        tempRow = tempRow.Substring(textQualifierPos + (textQualifier.Length * 2));
                    }
                    // Find next text qualifier.
                    else
                    {
                        int secondQualifierPos = tempRow.IndexOf(textQualifier, textQualifierPos + 1);
                        // A doubled qualifier inside the quotes is an escaped qualifier, not the closing one.
                        while (secondQualifierPos > -1 && tempRow.IndexOf(textQualifier + textQualifier, secondQualifierPos) == secondQualifierPos)
                            secondQualifierPos = tempRow.IndexOf(textQualifier, secondQualifierPos + (textQualifier.Length * 2));
                        if (secondQualifierPos > -1)
                        {
                            resultBuffer.Append(tempRow.Substring(textQualifierPos + textQualifier.Length, secondQualifierPos - (textQualifierPos + textQualifier.Length)).Replace(textQualifier + textQualifier, textQualifier).Trim());
                            tempRow = tempRow.Substring((secondQualifierPos + textQualifier.Length));
                        }
                        else
                        {
                            // An opening qualifier with no closing one fails the whole row rather
                            // than guessing where the field ends.
                            throw new Exception(string.Format("No closing text qualifier found when processing row [{0}].", row));
                        }
                    }
                }
                // Column separator is next. 
                else if (columnSeparatorPos == 0)
                {
                    resultBuffer.Append(splitChar);
                    tempRow = tempRow.Substring(columnSeparator.Length);
                }
                else
                {
                    resultBuffer.Append((tempRow.Substring(0, columnSeparatorPos) + splitChar.ToString()).Trim());
                    tempRow = tempRow.Substring(columnSeparatorPos + columnSeparator.Length);
                }
            }

            string result = resultBuffer.ToString();
            // Each field is trimmed, and a trailing separator produces a final empty field.
            return result.Split(splitChar);
        }

        #endregion
        //-----------------------------------------------------------------------------------------

    }
}
