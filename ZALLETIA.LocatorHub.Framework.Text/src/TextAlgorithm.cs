using System;
using System.Collections.Generic;

namespace ZALLETIA.LocatorHub.Framework.Text
{
    /// <summary>
    /// Stateless text helpers. Most methods assume upper-case input and throw on a null string,
    /// because they call members on it without a null check.
    /// </summary>
    public static class TextAlgorithm
    {

        #region Fuzzy Matching

        /// <summary>
        /// Returns the distinct, non-empty fuzzy forms of a string
        /// </summary>
        /// <param name="theString">The input string</param>
        /// <returns>The list of fuzzy variations</returns>
        public static List<string> GetFuzzyVariations(string theString)
        {
            // Variants are checked against the list before they are added, so the result holds no
            // duplicates. Empty variants are never added, so an input with no letters or digits
            // gives an empty list.
            List<string> variations = new List<string>();
            string aFuzzyForm = "";

            // There are four forms, from the flag pairs (plural removal, trailing-E strip): (T,F),
            // (F,F), (F,T), (T,T). The list keeps this order, minus duplicates.
            aFuzzyForm = BuildFuzzyForm(theString, true, false);
            if (!variations.Contains(aFuzzyForm) && aFuzzyForm != "")
                variations.Add(aFuzzyForm);

            aFuzzyForm = BuildFuzzyForm(theString, false, false);
            if (!variations.Contains(aFuzzyForm) && aFuzzyForm != "")
                variations.Add(aFuzzyForm);

            aFuzzyForm = BuildFuzzyForm(theString, false, true);
            if (!variations.Contains(aFuzzyForm) && aFuzzyForm != "")
                variations.Add(aFuzzyForm);

            aFuzzyForm = BuildFuzzyForm(theString, true, true);
            if (!variations.Contains(aFuzzyForm) && aFuzzyForm != "")
                variations.Add(aFuzzyForm);

            return variations;
        }

        /// <summary>
        /// This private method builds a comparison version of the inputString
        /// </summary>
        /// <param name="inputString">The input string</param>
        /// <param name="removePluralStems">Whether to remove plural letters at the end of words (eg turns boroughs into borough)</param>
        /// <param name="stripTrailingEs">Whether to strip off spare Es at the end of words (eg turns alligatore into alligator)</param>
        /// <returns></returns>
        private static string BuildFuzzyForm(string inputString, bool removePluralStems, bool stripTrailingEs)
        {
            // build working copy
            string aWorkingCopy = inputString;
            string newString = "";

            // Only the exact empty string returns early. A null input throws when it reaches the
            // cleaning step.
            if (aWorkingCopy == "") return "";

            // remove non-letters etc
            if (removePluralStems)
                aWorkingCopy = RemovePluralStems(aWorkingCopy, true);
            else
                aWorkingCopy = CleanString(aWorkingCopy);

            // strip training Es
            if (stripTrailingEs)
                aWorkingCopy = StripTrailingEs(aWorkingCopy);
            // Cleaning or stripping can empty a string that was not empty to begin with, for
            // example one made only of punctuation.
            if (aWorkingCopy == "") return "";

            // conduct pronounciation-based character transformations
            aWorkingCopy = aWorkingCopy.Replace(" ", ""); // get rid of ALL spaces
            // These replacements run before vowels are folded to I. After the fold, EIGH and WRI
            // could no longer be matched.
            aWorkingCopy = aWorkingCopy.Replace("EIGH", "EY"); // eg eighteen
            aWorkingCopy = aWorkingCopy.Replace("WRI", "RI"); // silent W in wri

            string eString = "";
            // A W is dropped only when it is at index 2 or later, is not the last character, and
            // follows consonant+O with a consonant after it. For example, KNOWLE loses its W, but
            // OWL and LOW keep theirs.
            for (int i = 0; i <= aWorkingCopy.Length - 1; i++)
            {
                // W inside a word, is it pronounced?
                if (i > 1 && i < aWorkingCopy.Length - 1 && aWorkingCopy[i] == 'W')
                {
                    // exclude W between consonant+O and a consonant:
                    if (!(aWorkingCopy[i - 1] == 'O' && IsConsonant(aWorkingCopy[i - 2]) && IsConsonant(aWorkingCopy[i + 1])))
                        eString += aWorkingCopy[i];
                }
                else
                    eString += aWorkingCopy[i];
            }
            aWorkingCopy = eString;

            // MAC must become MC before A turns into I. Otherwise MAC would become MIK and never
            // match MC spellings.
            aWorkingCopy = aWorkingCopy.Replace("MAC", "MC");
            aWorkingCopy = aWorkingCopy.Replace("PH", "P");
            // Every vowel and Y folds to I, so vowel differences do not count. For example, SMITH
            // and SMYTHE both end up as SMIT, after the trailing-E strip, the PH step and the run
            // collapse.
            aWorkingCopy = aWorkingCopy.Replace("A", "I");
            aWorkingCopy = aWorkingCopy.Replace("E", "I");
            aWorkingCopy = aWorkingCopy.Replace("O", "I");
            aWorkingCopy = aWorkingCopy.Replace("U", "I");
            aWorkingCopy = aWorkingCopy.Replace("Y", "I");
            // This runs after MAC to MC, so the C of MC also becomes K (MACDONALD becomes
            // MKDINILD). K is not folded any further.
            aWorkingCopy = aWorkingCopy.Replace("C", "K");

            // build up the comparison string
            for (int i = 0; i <= aWorkingCopy.Length - 1; i++)
            {
                // Each run of the same character collapses to one: IIKK becomes IK. Double letters
                // and adjacent folded vowels therefore compare equal.
                if (newString == "")
                    newString += aWorkingCopy.Substring(i, 1);
                else if (!newString.EndsWith(aWorkingCopy.Substring(i, 1)))
                    newString += aWorkingCopy.Substring(i, 1);
            }
            return newString;
        }

        /// <summary>
        /// This private method strips off Es at the end of words
        /// </summary>
        /// <param name="thewords">The words in question</param>
        /// <returns>The words without trailing Es</returns>
        private static string StripTrailingEs(string thewords)
        {
            string[] aParts = thewords.Split(' ');
            string tmpString = "";
            foreach (string aWord in aParts)
            {
                if (tmpString != "")
                    tmpString += " ";
                // Only words longer than 3 characters lose a final E, so short words such as THE
                // and ONE keep it. The test is case-sensitive and only matches upper-case E.
                if (aWord.EndsWith("E") && aWord.Length > 3)
                    tmpString += aWord.Substring(0, aWord.Length - 1);
                else
                    tmpString += aWord;
            }
            return tmpString;
        }

        /// <summary>
        /// This method returns True if the character is a consonant
        /// </summary>
        /// <param name="aCharacter"></param>
        /// <returns></returns>
        public static bool IsConsonant(Char aCharacter)
        {
            // Any character that is not one of the five upper-case vowels counts as a consonant.
            // That includes Y, digits, spaces and lower-case vowels.
            switch (aCharacter)
            {
                case 'A':
                case 'E':
                case 'I':
                case 'O':
                case 'U':
                    return false;
                default:
                    return true;
            }
        }

        /// <summary>
        /// This method returns True if the character is a vowel
        /// </summary>
        /// <param name="aCharacter"></param>
        /// <returns></returns>
        public static bool IsVowel(Char aCharacter)
        {
            switch (aCharacter)
            {
                case 'A':
                case 'E':
                case 'I':
                case 'O':
                case 'U':
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// A fuzzy string similarity function that deals with character translations etc
        /// </summary>
        /// <param name="string1">String 1</param>
        /// <param name="string2">String 2</param>
        /// <returns>A similarity measure 0-100 indicated how similar the strings are</returns>
        public static double StringSimilarity(string string1, string string2)
        {
            // Two empty strings score 0, not 100. This check also prevents a division by zero.
            if (string1.Length + string2.Length == 0)
                return 0.0;
            long aMatchLength = php_similar_char(string1, string1.Length, string2, string2.Length);
            // The score is the number of matching characters times 200, divided by the total
            // length, so it runs from 0 to 100. Integer division truncates it: for "ABC" and "ABD"
            // the match is 2, and 400/6 gives 66, not 66.67.
            return aMatchLength * 200 / (string1.Length + string2.Length);
        }

        /// <summary>
        /// php similar character match
        /// </summary>
        /// <param name="txt1">firstpart</param>
        /// <param name="len1"></param>
        /// <param name="txt2"></param>
        /// <param name="len2"></param>
        /// <returns></returns>
        private static int php_similar_char(string txt1, int len1, string txt2, int len2)
        {
            // This is a recursive longest-common-substring count. Take the longest shared run,
            // then repeat the search on the parts to its left and to its right.
            int sum = 0;
            int pos1 = 0, pos2 = 0;
            int max = 0;
            sum = 0;
            php_similar_str(ref txt1, len1, ref txt2, len2, ref pos1, ref pos2, ref max);
            if ((sum = max) != 0)
            {
                // The left recursion passes the prefix lengths pos1 and pos2 with the original
                // strings, so only the text before the match is searched.
                if (pos1 > 0 && pos2 > 0)
                    sum += php_similar_char(txt1, pos1, txt2, pos2);
                // The right recursion takes substrings so that indexing starts at 0 again. Both
                // remainders must be non-empty.
                if ((pos1 + max) < len1 && (pos2 + max) < len2)
                    sum += php_similar_char
                        (txt1.Substring(pos1 + max), len1 - (pos1 + max), txt2.Substring(pos2 + max), len2 - (pos2 + max));
            }
            return sum;
        }

        /// <summary>
        /// This is a brute-force search costing O(len1*len2*match length). Because the test is
        /// strictly "l &gt; max", ties keep the earliest position in txt1, then in txt2. When
        /// nothing matches, max stays 0 and pos1 and pos2 are left unchanged.
        /// </summary>
        private static void php_similar_str(ref string txt1, int len1, ref string txt2, int len2, ref int pos1, ref int pos2, ref int max)
        {
            max = 0;
            int aPost1 = 0;
            for (; aPost1 < len1; aPost1++)
            {
                for (int aPost2 = 0; aPost2 < len2; aPost2++)
                {
                    int l = 0;
                    for (l = 0; (((aPost1 + l) < len1) && ((aPost2 + l) < len2) && (txt1[aPost1 + l] == txt2[aPost2 + l])); l++)
                    {
                        //empty loop
                    }
                    if (l > max)
                    {
                        max = l;
                        pos1 = aPost1;
                        pos2 = aPost2;
                    }
                }
            }
        }

        /// <summary>
        /// Removes plural stems from a string, eg boroughs will come back as borough
        /// </summary>
        /// <param name="thewords">String to remove the plurals from</param>
        /// <param name="bCleanStringFirst">Whether to clean the string first</param>
        /// <returns>string without plurals</returns>
        public static string RemovePluralStems(string thewords, bool bCleanStringFirst)
        {
            //first make it just 'words'
            string[] parts;
            // Words that become empty, such as those produced by repeated spaces, are skipped, so
            // the output has single spaces.
            string NewWords = "";
            if (bCleanStringFirst)
                thewords = CleanString(thewords);
            parts = thewords.Split(' ');
            for (int partNo = 0; partNo <= parts.Length - 1; partNo++)
            {
                parts[partNo] = RemovePluralStemFromSingleWord(parts[partNo]);
                if (!string.IsNullOrEmpty(parts[partNo]))
                {
                    if (!string.IsNullOrEmpty(NewWords)) NewWords += " ";
                    NewWords += parts[partNo];
                }
            }
            return NewWords;
        }

        /// <summary>
        /// Removes the plural stem from just a single word
        /// </summary>
        /// <param name="theword"></param>
        /// <returns></returns>
        public static string RemovePluralStemFromSingleWord(string theword)
        {
            string t2 = theword;
            // The word is upper-cased and trimmed before the tests, so every return value is upper
            // case and the suffix tests only need to handle capitals.
            theword = theword.Trim().ToUpper();
            // Words shorter than 3 characters are returned unchanged, apart from trim and
            // upper-casing.
            if (theword.Length >= 3)
            {
                // SSES drops only "ES": CLASSES becomes CLASS.
                if (theword.EndsWith("SSES"))
                    t2 = theword.Substring(0, theword.Length - 2);
                else if (theword.EndsWith("IES"))
                {
                    // A 4-letter IES word keeps its first 3 letters (PIES becomes PIE). Longer
                    // words swap IES for IE (LORRIES becomes LORRIE).
                    if (theword.Length == 4)
                        t2 = theword.Substring(0, 3);
                    else
                        t2 = theword.Substring(0, theword.Length - 3) + "IE";
                }
                else if (theword.EndsWith("S") & !theword.EndsWith("US") & !theword.EndsWith("SS"))
                {
                    // A trailing S is removed only when a vowel appears before the last two
                    // letters. For example, ROADS becomes ROAD, but GAS stays the same because "G"
                    // has no vowel.
                    if (ContainsVowel(theword.Substring(0, theword.Length - 2)))
                        t2 = theword.Substring(0, theword.Length - 1);
                    else
                        t2 = theword;
                }
                else
                    t2 = theword;
            }
            else
                t2 = theword;
            return t2;
        }

        /// <summary>
        /// Only the upper-case A, E, I, O and U count. Y and lower-case vowels do not.
        /// </summary>
        public static bool ContainsVowel(string aString)
        {
            int len = aString.Length;
            for (int a = 0; a < len; a++)
            {
                char c = (aString[a]);
                switch (c)
                {
                    case 'A':
                    case 'E':
                    case 'I':
                    case 'O':
                    case 'U':
                        return true;
                }
            }
            return false;
        }


        #endregion
        #region string tidying

        /// <summary>
        /// This method simply wraps CleanString.
        /// The result should be suitable as a 'clean' string for searching.
        /// </summary>
        /// <param name="inText">Text copy to turn into the 'clean' form</param>
        /// <returns></returns>
        public static string CleanForm(string inText)
        {
            return CleanString(inText);
        }

        /// <summary>
        /// This private method returns the string in uppercase, keeping only letters and digits, with single spaces between words and apostrophes dropped
        /// </summary>
        /// <param name="string_in"></param>
        /// <returns></returns>
        private static string CleanString(string string_in)
        {
            string cleanString = string.Empty;
            // The output is upper case with apostrophes removed, so O'NEIL becomes ONEIL. Any
            // other non-alphanumeric character becomes a single space separator.
            string workingString = string_in.ToUpper().Trim();
            for (int i = 0; i < workingString.Length; i++)
            {
                if (workingString[i] == ' ')
                {
                    // Spaces are never added at the start, and never twice in a row. The final
                    // Trim removes any trailing space.
                    if (cleanString != "")
                        if (!cleanString.EndsWith(" "))
                        {
                            cleanString += " ";
                        }
                }
                else
                {
                    // Remove apostrophes by not cleaning them
                    if (workingString[i].ToString() != "'")
                    {
                        if (IsLegalChar(workingString[i].ToString()))
                            cleanString += workingString[i];
                        else
                        {
                            if (cleanString != "")
                            {
                                if (!cleanString.EndsWith(" "))
                                {
                                    cleanString += " ";
                                }
                            }
                        }
                    }
                }


            }
            return cleanString.Trim();
        }

        /// <summary>
        /// This method Tidies a string of text, returning it in all uppercase, without double spaces, characters like brakets, hashes and slashes removed.
        /// </summary>
        /// <param name="inText">Text copy to turn into the 'clean' form</param>
        /// <param name="inAllowedLetters"></param>
        /// <param name="charreplacelist">Characters to find in input string that must be replaced with alternative characters</param>
        /// <param name="charreplacewithlist">Characters to replace the character with</param>
        /// <returns></returns>
        public static string CleanForm(string inText, char[] inAllowedLetters, char[] charreplacelist, string[] charreplacewithlist)
        {
            string cleanVersion = "";
            string workingCopy = inText.ToUpper().Trim();
            // charreplacelist and charreplacewithlist are paired by index, so the second must be
            // at least as long as the first. If a character appears more than once in
            // charreplacelist, its first position wins.
            string searchlist = new string(charreplacelist);

            for (int letterIndex = 0; letterIndex < workingCopy.Length; letterIndex++)
            {
                if (workingCopy[letterIndex] == ' ')
                {
                    if (!string.IsNullOrEmpty(cleanVersion))
                    {
                        if (!cleanVersion.EndsWith(" "))
                        {

                            cleanVersion += " ";
                        }
                    }
                }
                else if (searchlist.IndexOf(workingCopy[letterIndex]) >= 0)
                {
                    int aPostion = searchlist.IndexOf(workingCopy[letterIndex]);
                    cleanVersion += charreplacewithlist[aPostion];
                }
                else if (workingCopy[letterIndex].ToString().IndexOfAny(inAllowedLetters) >= 0)
                {
                    cleanVersion += workingCopy[letterIndex].ToString();
                }
                else if (!string.IsNullOrEmpty(cleanVersion))
                {

                    if (!cleanVersion.EndsWith(" "))
                    {
                        cleanVersion += " ";
                    }
                }
            }


            return cleanVersion.Trim();
        }
        /// <summary>
        /// This method tests if a character is a 'legal', ie not to be removed, character when CleanForm is called.
        /// </summary>
        /// <param name="thechar">The character being tested for legality</param>
        /// <returns>Boolean with True indicating that the character is legal</returns>
        private static bool IsLegalChar(string thechar)
        {
            // Only A-Z and 0-9 are legal. Accented letters are dropped unless the text first goes
            // through RemoveLatinAccentedChars.
            if (thechar.IndexOfAny(new char[] { 'A', 'B', 'C', 'D', 'E', 'F', 'G',
                        'H','I','J','K','L','M','N','O','P','Q','R','S','T','U','V','W','X','Y','Z','1','2','3','4','5','6','7','8','9','0' }) > -1)
                return true;
            else
                return false;
        }
        /// <summary>
        /// Returns a comma seperated string
        /// </summary>
        /// <param name="stringArray"></param>
        /// <returns></returns>
        public static string CommaAppend(string[] stringArray)
        {
            string newString = "";
            foreach (string aString in stringArray)
            {
                // The separator depends on the text built so far, not on the index. Leading empty
                // entries therefore add no separator: {"", "", "A"} gives "A".
                if (!string.IsNullOrEmpty(newString))
                    newString += ",";
                newString += aString;
            }
            return newString;
        }
        /// <summary>
        /// Appends the strings using the specified separator string, optionally skipping empty entries.
        /// </summary>
        /// <param name="inStrings"></param>
        /// <param name="inSeparator"></param>
        /// <param name="bSurpressNulls"> Set this flag to True to ignore empty field entries and thus reduce the number of separators.</param>
        /// <returns></returns>
        public static string CommaAppend(string[] inStrings, string inSeparator, bool bSurpressNulls)
        {
            if (!bSurpressNulls) return CommaAppend(inStrings, inSeparator);
            string result = "";
            foreach (string aString in inStrings)
            {
                // Don't append connectors if the string is empty
                if (!(string.IsNullOrEmpty(result) || string.IsNullOrEmpty(aString)))
                    result += inSeparator;
                result += aString;
            }
            return result;
        }
        /// <summary>
        /// Takes and array of strings, and appends it using the specified separator string
        /// </summary>
        /// <param name="inStrings">String Array to comma seperate</param>
        /// <param name="inSeparator">Separator string</param>
        /// <returns>Comma-seperated string</returns>
        public static string CommaAppend(string[] inStrings, string inSeparator)
        {
            string result = "";
            foreach (string aString in inStrings)
            {
                if (!String.IsNullOrEmpty(result))
                    result += inSeparator;
                result += aString;
            }
            return result;
        }
        /// <summary>
        /// This method allows you to quote all the outputs
        /// </summary>
        /// <param name="inStrings"></param>
        /// <param name="inTextQualifier"></param>
        /// <param name="inLineTextQualifierReplacement"></param>
        /// <returns></returns>
        public static string CommaAppend(string[] inStrings, char inTextQualifier, string inLineTextQualifierReplacement)
        {
            string result = "";
            foreach (string aString in inStrings)
            {
                if (!string.IsNullOrEmpty(result))
                    result += ",";
                // Every entry is wrapped in the qualifier, and any qualifier inside it is replaced
                // first. A null entry throws here.
                result += inTextQualifier + aString.Replace(inTextQualifier.ToString(), inLineTextQualifierReplacement) + inTextQualifier;
            }
            return result;
        }
        /// <summary>
        /// Appends the trimmed strings using the separator, skipping empty entries and entries equal to the one before.
        /// Stops at the first null entry.
        /// </summary>
        /// <param name="stringArray"></param>
        /// <param name="separator"></param>
        /// <returns></returns>
        public static string CommaAppendNoSuccessiveDuplicates(string[] stringArray, string separator)
        {
            string newString = "";
            int maxlen = stringArray.Length;

            if (maxlen == 0) return "";

            // The first entry is always added, even when it is empty. A null first entry throws.
            newString = stringArray[0].Trim();

            for (int index = 1; index < maxlen; index++)
            {
                if (stringArray[index] == null)
                    break;
                // This condition is always true, because the loop starts at 1.
                if (index > 0)
                {
                    // Duplicates are compared before trimming and are case-sensitive. "A" and "A "
                    // are therefore not counted as successive duplicates.
                    if (stringArray[index] != stringArray[index - 1])
                    {
                        if (!string.IsNullOrEmpty(stringArray[index].Trim()))
                        {
                            if (!string.IsNullOrEmpty(newString)) newString += separator;
                            newString += stringArray[index].Trim();
                        }
                    }
                }
            }
            return newString;
        }
        /// <summary>
        /// This Methods returns a count of the words in the string provided
        /// </summary>
        /// <param name="intext"></param>
        /// <returns></returns>
        public static int WordCount(string intext)
        {
            intext = intext.Trim();

            if (string.IsNullOrEmpty(intext))
                return 0;
            else
                return (intext.Length - intext.Replace(" ", "").Length) + 1;
        }
        /// <summary>
        /// Checks if the input string contains any of the possible choices in the array.
        /// Pretty much a wrapper around String.IndexOf to include a '==' type interface
        /// </summary>
        /// <param name="inSourceText"></param>
        /// <param name="inStringsToSearchFor"></param>
        /// <returns>True if the SourceText contains at least one of the Set StringsToSearchFor</returns>
        public static bool ContainsAny(string inSourceText, string[] inStringsToSearchFor)
        {
            // Empty source text returns false even when the search list holds an empty string.
            // Otherwise an empty search string matches at index 0.
            if (string.IsNullOrEmpty(inSourceText)) return false;
            foreach (string aString in inStringsToSearchFor)
                if (inSourceText.IndexOf(aString) >= 0)
                    return true;
            return false;
        }
        /// <summary>
        /// Replaces accented Latin characters with their unaccented equivalents
        /// </summary>
        /// <param name="Instring"></param>
        /// <returns></returns>
        public static string RemoveLatinAccentedChars(string Instring)
        {
            string newIn = "";              //output string without accented characters
            for (int i = 0; i < Instring.Length; ++i) // loop for through each charecter.
            {
                // The switch uses the UTF-16 code unit value. Cases 192-255 are Latin-1 letters.
                // Cases below 160 fall in the C1 control range, so they only match text that
                // carries those control characters.
                switch (Convert.ToInt32(Instring[i]))  // character code
                {

                    case 138:           // for Š
                        newIn += "S"; continue;

                    // Ligatures expand to two letters, so the result can be longer than the input.
                    case 140:           // for uppercase OE
                        newIn += "OE"; continue;

                    case 142:           // for Ž
                        newIn += "Z"; continue;


                    case 154:           //for š
                        newIn += "S"; continue;

                    case 156:           // for lowercase oe

                        {
                            newIn += "OE";
                            continue;
                        }

                    case 158:           // for ž
                        newIn += "Z"; continue;

                    case 159:           // for Ÿ
                        newIn += "Y"; continue;

                    case 192:           //for À
                    case 193:           //for Á 
                    case 194:           //for Â 
                    case 195:           //for Ã 
                    case 196:           //for Ä 
                    case 197:           // for Å
                        newIn += "A"; continue;

                    case 198:           // for Æ
                        newIn += "AE"; continue;

                    case 199:           // for Ç
                        newIn += "C"; continue;

                    case 200:           // for È
                    case 201:           // for É
                    case 202:           // for Ê
                    case 203:           // for Ë
                        newIn += "E"; continue;


                    case 204:           // for Ì
                    case 205:           // for Í
                    case 206:           // for Î
                    case 207:           // for Ï
                        newIn += "I"; continue;

                    case 208:           // for Ð
                        newIn += "D"; continue;

                    case 209:           // for Ñ 
                        newIn += "N"; continue;

                    case 210:           // for Ò 
                    case 211:          // for Ó
                    case 212:           // for Ô
                    case 213:          // for Õ
                    case 214:
                        newIn += "O"; continue; // for Ö
                    case 217:           // for Ù
                    case 218:           // for Ú
                    case 219:           // for Û
                    case 220:
                        newIn += "U"; continue; // for Ü
                    case 221:

                        {
                            newIn += "Y";
                            continue;
                        }

                    case 222:
                        {
                            newIn += "TH";
                            continue;
                        }
                    // Results do not all keep the input's case. ß gives lower-case "ss", and
                    // lower-case æ gives "AE". This matters when the result is compared before
                    // upper-casing.
                    case 223:
                        {
                            newIn += "ss";
                            continue;
                        }
                    case 224:
                    case 225:
                    case 226:
                    case 227:
                    case 228:
                    case 229:
                        {
                            newIn += "a";
                            continue;
                        }
                    case 230:
                        {
                            newIn += "AE";
                            continue;
                        }
                    case 231:
                        {
                            newIn += "c";
                            continue;
                        }
                    case 232:
                    case 233:
                    case 234:
                    case 235:
                        {
                            newIn += "e";
                            continue;
                        }
                    case 236:
                    case 237:
                    case 238:
                    case 239:
                        {
                            newIn += "i";
                            continue;
                        }
                    case 241:
                        {
                            newIn += "n";
                            continue;
                        }
                    case 242:
                    case 243:
                    case 244:
                    case 245:
                    case 246:
                        {
                            newIn += "o";
                            continue;
                        }


                    case 249:
                    case 250:
                    case 251:
                    case 252:
                        {
                            newIn += "u";
                            continue;
                        }


                    case 253:
                        {
                            newIn += "Y";
                            continue;
                        }


                    case 254:
                        {
                            newIn += "th";
                            continue;
                        }


                    case 255:
                        {
                            newIn += "Y";
                            continue;
                        }
                }
                // Characters with no case fall through unchanged. These include 215, 216, 240 and
                // 247/248, along with all other code points.
                newIn += Instring[i];
            }
            return (newIn);
        }

        #endregion
    }
}
