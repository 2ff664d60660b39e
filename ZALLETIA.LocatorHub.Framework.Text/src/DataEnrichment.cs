using System.Collections.Generic;
using System;
using System.Text.RegularExpressions;
using System.Xml;

namespace ZALLETIA.LocatorHub.Framework.Text
{
    /// <summary>
    /// An ordered list of prefix-removal, suffix-removal and substitution rules used to derive
    /// variants of a field value. Until the first GenerateEnrichedValues call, SearchText holds
    /// plain text. After that call, it holds a regex pattern.
    /// </summary>
    public class DataEnrichments
    {
        bool _Prepared;
        List<DataEnrichment> _Enrichments = new List<DataEnrichment>();
        Dictionary<DataEnrichment, string> _OriginalSearchTexts = new Dictionary<DataEnrichment, string>();

        /// <summary>
        /// Loads rules grouped by type: all SUFFIX elements, then SUBSTITUTE, then PREFIX. Element
        /// and attribute names are case-sensitive upper case here. Values are not trimmed, and
        /// missing attributes become "".
        /// </summary>
        public DataEnrichments(XmlNode inDataEnrichmentDefinition)
        {
            XmlNodeList Suffixes = inDataEnrichmentDefinition.SelectNodes(".//SUFFIX");
            foreach (XmlNode Suffix in Suffixes)
            {
                _Enrichments.Add(new DataEnrichment(
                    DataEnrichmentType.SuffixRemoval,
                    Suffix.Attributes.GetNamedItem("VALUE") != null ? Suffix.Attributes.GetNamedItem("VALUE").InnerText : "",
                    Suffix.Attributes.GetNamedItem("REPLACE") != null ? Suffix.Attributes.GetNamedItem("REPLACE").InnerText : "",
                    Suffix.Attributes.GetNamedItem("FIELD") != null ? Suffix.Attributes.GetNamedItem("FIELD").InnerText : ""));
            }
            XmlNodeList Substitutions = inDataEnrichmentDefinition.SelectNodes(".//SUBSTITUTE");
            foreach (XmlNode Substitution in Substitutions)
            {
                _Enrichments.Add(new DataEnrichment(
                    DataEnrichmentType.Substitution,
                    Substitution.Attributes.GetNamedItem("VALUE") != null ? Substitution.Attributes.GetNamedItem("VALUE").InnerText : "",
                    Substitution.Attributes.GetNamedItem("REPLACE") != null ? Substitution.Attributes.GetNamedItem("REPLACE").InnerText : "",
                    Substitution.Attributes.GetNamedItem("FIELD") != null ? Substitution.Attributes.GetNamedItem("FIELD").InnerText : ""));
            }
            XmlNodeList Prefixes = inDataEnrichmentDefinition.SelectNodes(".//PREFIX");
            foreach (XmlNode Prefix in Prefixes)
            {
                _Enrichments.Add(new DataEnrichment(
                    DataEnrichmentType.PrefixRemoval,
                    Prefix.Attributes.GetNamedItem("VALUE") != null ? Prefix.Attributes.GetNamedItem("VALUE").InnerText : "",
                    Prefix.Attributes.GetNamedItem("REPLACE") != null ? Prefix.Attributes.GetNamedItem("REPLACE").InnerText : "",
                    Prefix.Attributes.GetNamedItem("FIELD") != null ? Prefix.Attributes.GetNamedItem("FIELD").InnerText : ""));
            }
        }

        /// <summary>
        /// Loads rules in document order, matching element and attribute names case-insensitively
        /// and trimming each value. Any other element is skipped.
        /// </summary>
        public DataEnrichments(string xmlFilePath)
        {
            DataEnrichmentType type;
            string nodeName = "";
            string applyToField = "";
            string replacement = "";
            string value = "";

            XmlTextReader textReader = new XmlTextReader(xmlFilePath);

            while (textReader.Read())
            {
                //Read the nodes name 
                XmlNodeType nType = textReader.NodeType;

                if(nType == XmlNodeType.Element)
                {
                    nodeName = textReader.Name.ToUpper();

                    switch(nodeName)
                    {
                        case ("SUFFIX"):
                            type = DataEnrichmentType.SuffixRemoval;
                            break;
                        case ("SUBSTITUTE"):
                            type = DataEnrichmentType.Substitution;
                            break;
                        case ("PREFIX"):
                            type = DataEnrichmentType.PrefixRemoval;
                            break;
                        default:
                            type = DataEnrichmentType.Unknown;
                            break;
                    }

                    if (type != DataEnrichmentType.Unknown)
                    {
                        {
                            // Values are reset for each element so a missing attribute does not
                            // inherit the previous element's value.
                            value = "";
                            replacement = "";
                            applyToField = "";

                            while (textReader.MoveToNextAttribute())
                            {
                                switch (textReader.Name.ToUpper())
                                {
                                    case "VALUE":
                                        value = textReader.Value;
                                        value = value.Trim();
                                        break;

                                    case "REPLACE":
                                        replacement = textReader.Value;
                                        replacement = replacement.Trim();
                                        break;

                                    case "FIELD":
                                        applyToField = textReader.Value;
                                        applyToField = applyToField.Trim();
                                        break;
                                }
                            }
                        }

                        //Add the new attribute to the list.
                        _Enrichments.Add(new DataEnrichment(type, value, replacement, applyToField));
                    }
                }
            }
            textReader.Close();
            textReader = null;

        }

        public DataEnrichments()
        {
        }

        public void Save(string xmlFilePath)
        {
            string fromValue = "";
            string nodeName = "";

            // The key combines type and all three texts. Two identical rules therefore make Add
            // throw ArgumentException, and output comes out sorted by that key rather than in list
            // order.
            System.Collections.Generic.SortedList<string, int> originalOrder = new System.Collections.Generic.SortedList<string, int>();
            for (int i = 0; i < this._Enrichments.Count; i++)
            {
                fromValue = this._Enrichments[i].TypeOfDataEnrichment.ToString() + "~" + 
                            this._Enrichments[i].SearchText + "~" +
                            this._Enrichments[i].ReplaceText + "~" +
                            this._Enrichments[i].AppliesToField;
                originalOrder.Add(fromValue, i);
            }

            XmlTextWriter textWriter = new XmlTextWriter(xmlFilePath, null);
            textWriter.Formatting = Formatting.Indented;

            textWriter.WriteStartDocument();
            textWriter.WriteStartElement("ENRICHMENTS");

            foreach (var pair in originalOrder)
            {
                switch (this._Enrichments[pair.Value].TypeOfDataEnrichment)
                {
                    case (DataEnrichmentType.SuffixRemoval):
                        nodeName = "suffix";
                        break;
                    case (DataEnrichmentType.PrefixRemoval):
                        nodeName = "prefix";
                        break;
                    case (DataEnrichmentType.Substitution):
                        nodeName = "substitute";
                        break;
                }

                textWriter.WriteStartElement(nodeName);

                // Empty attributes are omitted, and both loaders read a missing attribute back as
                // "". Save writes the search text as it was before the rules were prepared.
                if (SavedSearchText(this._Enrichments[pair.Value]) != "")
                {
                    textWriter.WriteAttributeString("value", SavedSearchText(this._Enrichments[pair.Value]));
                }
                if (this._Enrichments[pair.Value].ReplaceText != "")
                {
                    textWriter.WriteAttributeString("replace", this._Enrichments[pair.Value].ReplaceText);
                }
                if (this._Enrichments[pair.Value].AppliesToField != "")
                {
                    textWriter.WriteAttributeString("field", this._Enrichments[pair.Value].AppliesToField);
                }

                textWriter.WriteEndElement();
            }

            textWriter.WriteEndElement();
            textWriter.WriteEndDocument();
            textWriter.Flush();

            textWriter.Close();
        }

        private string SavedSearchText(DataEnrichment enrichment)
        {
            string original;
            if (_OriginalSearchTexts.TryGetValue(enrichment, out original))
            {
                return original;
            }
            return enrichment.SearchText;
        }

        public void Add(DataEnrichment inEnrichment)
        {
            _Enrichments.Add(inEnrichment);
        }

        public void Remove(DataEnrichment inEnrichment)
        {
            _Enrichments.Remove(inEnrichment);
        }

        public void RemoveAt(int index)
        {
            _Enrichments.RemoveAt(index);
        }

        public void Clear()
        {
            _Enrichments = new List<DataEnrichment>();
        }

        public DataEnrichment this[int index]
        {
            get { return _Enrichments[index]; }
        }

        public int Count()
        {
            return _Enrichments.Count;
        }

        #region "Enrichment Methods"
        //*************************************************
        // This method will go through all of the Enrichment
        // data and generate the relevant variations on the
        // specified (field) inputstring. 
        //*************************************************

        public List<string> GenerateEnrichedValues(string inputString, string AppliesToField)
        {
            List<string> newStrings = new List<string>();

            //Set default values
            string newValue = "";
            bool substitutionCheckNeeded = false;

            //This function prepares the enrichment values from the standard search text to one with the correct. Regex syntax e.g. from 'X' -> '\bX\b'
            if (_Prepared == false)
            {
                PrepareEnrichments();
            }

            //Trim the input string
            inputString = inputString.Trim();

            //Add the current string in the given order prior to `enrichment`:
            newStrings.Add(inputString);

            for (int i = 0; i < _Enrichments.Count; i++)
            {
                if (_Enrichments[i].TypeOfDataEnrichment == DataEnrichmentType.Substitution && _Enrichments[i].AppliesToField == AppliesToField)
                {
                    substitutionCheckNeeded = true;
                }

                // Prefix rules act only on the original input, so two prefixes are never removed
                // from the same string.
                if (_Enrichments[i].TypeOfDataEnrichment == DataEnrichmentType.PrefixRemoval)
                {
                    //Prefixes first. (Apply to the original value)
                    // ~ dba remove ~ Enterprise dba NorthPole => Enterprise NorthPole
                    // Copy current value
                    newValue = Regex.Replace(inputString, _Enrichments[i].SearchText, "");

                    //Clear remaining whitespace, this _replace would have left extra whitespace
                    newValue = newValue.Trim();

                    //Replace extra whitespace:
                    newValue = Regex.Replace(newValue, "\\s{2,}", " ");

                    //Check to see if this string has already been created
                    if (!(newStrings.Contains(newValue)))
                    {
                        //Add new enrichment to list:
                        newStrings.Add(newValue);
                    }
                }

            }

            for (int i = 0; i < _Enrichments.Count; i++)
            {
                if (_Enrichments[i].TypeOfDataEnrichment == DataEnrichmentType.SuffixRemoval)
                {
                    //~Then Suffixes (Current string list)
                    // ~ name removal ~ Enterprise NorthPole name => Enterprise NorthPole
                    //Now apply these to each string that exists now on the list:
                    for (int j = 0; j < newStrings.Count; j++)
                    {
                        //Copy current value
                        newValue = Regex.Replace(newStrings[j], _Enrichments[i].SearchText, "");

                        //Clear remaining whitespace, this _replace would have left extra whitespace
                        newValue = newValue.Trim();

                        //Replace extra whitespace:
                        newValue = Regex.Replace(newValue, "\\s{2,}", " ");

                        //Check to see if this string has already been created
                        if (!(newStrings.Contains(newValue)))
                        {
                            //Add new enrichment to list:
                            newStrings.Add(newValue);
                        }
                    }
                }
            }

            //Now, substitutions on all strings:
            //If required:
            if (substitutionCheckNeeded == true)
            {
                //From:
                //~ football i => Football One, 

                //To:
                //~ football => football one, 
                //~ i => One

                for (int i = 0; i < _Enrichments.Count; i++)
                {
                    if (_Enrichments[i].TypeOfDataEnrichment == DataEnrichmentType.Substitution && _Enrichments[i].AppliesToField == AppliesToField)
                    {
                        //Now apply these to each string that exists:
                        for (int j = 0; j < newStrings.Count; j++)
                        {
                            //Copy current value
                            newValue = Regex.Replace(newStrings[j], _Enrichments[i].SearchText, _Enrichments[i].ReplaceText);

                            //Clear remaining whitespace, this _replace would have left extra whitespace
                            newValue = newValue.Trim();

                            //Replace extra whitespace:
                            newValue = Regex.Replace(newValue, "\\s{2,}", " ");

                            //Check to see if this string has already been created
                            if (!(newStrings.Contains(newValue)))
                            {
                                //Add new enrichment to list:
                                newStrings.Add(newValue);
                            }
                        }
                    }
                }
            }

            return newStrings;

        }

        /// <summary>
        /// Turns each search text into an anchored regex pattern. Prefixes use ^X\b, suffixes use
        /// \bX$, and substitutions use \bX\b. The text comes from CleanForm and is not
        /// regex-escaped, so regex metacharacters in it keep their meaning. Matching is
        /// case-sensitive.
        /// </summary>
        private void PrepareEnrichments()
        {
            //This function prepares the enrichment values from the standard search text to one with the correct. Regex syntax e.g. from 'X' -> '\bX\b'
            //To do this call clean string on the string then pack a '\b' on to either end of the value. Also fill the replace text with a space 
            // if it is not greater than one character. '' is not allowed due to prefix iteration, a space instead of '' is functionally the same.

            string tempString = "";
            string enLookFor = "";
            string enReplaceWith = "";

            string tempReplaceString = "";
            for (int i = 0; i < _Enrichments.Count; i++)
            {

                tempReplaceString = "";
                tempString ="";
                enLookFor = TextAlgorithm.CleanForm(_Enrichments[i].SearchText);
                enReplaceWith = _Enrichments[i].ReplaceText;

                tempReplaceString = "";

                switch (_Enrichments[i].TypeOfDataEnrichment)
                {
                    case (DataEnrichmentType.PrefixRemoval):
                        tempString = "^" + enLookFor + "\\b";                        
                        break;
                    case (DataEnrichmentType.SuffixRemoval):
                        tempString = "\\b" + enLookFor  + "$";
                        break;
                    case (DataEnrichmentType.Substitution):
                        tempString = "\\b" + enLookFor + "\\b";
                        if (_Enrichments[i].ReplaceText.Length == 0)
                        {
                            tempReplaceString = " ";
                        }
                        else
                        {
                            tempReplaceString = enReplaceWith;
                        }
                        break;

                }

                _OriginalSearchTexts[_Enrichments[i]] = _Enrichments[i].SearchText;
                _Enrichments[i].SearchText = tempString;
                // For prefix and suffix rules, ReplaceText ends up as "", since those rules only
                // remove text.
                _Enrichments[i].ReplaceText = tempReplaceString;
            }
            _Prepared = true;
        }

        /// <summary>
        /// Returns true when the string is at least six characters long and ends in "saurus",
        /// ignoring case.
        /// </summary>
        static bool AlreadyPresent(string inString)
        {
            if (inString.Length > 5 && inString.Substring(inString.Length - 6).ToLower() == "saurus")
            {
                return true;
            }
            else
            {
                return false;
            }

        }

        #endregion
    }

    /// <summary>
    /// One rule. SearchText is the text to find, ReplaceText is used only by substitutions, and
    /// AppliesToField limits substitutions to a single field.
    /// </summary>
    public class DataEnrichment
    {
        DataEnrichmentType _TypeOfDataEnrichment;
        string _ReplaceText;
        string _AppliesToField;
        string _SearchText;

        public DataEnrichment()
        {
        }

        public DataEnrichment(DataEnrichmentType typeOfDataEnrichment, string searchText, string replaceText, string appliedField)
        {
            TypeOfDataEnrichment = typeOfDataEnrichment;
            _AppliesToField = appliedField;
            _ReplaceText = replaceText;
            _SearchText = searchText;
        }

        public DataEnrichmentType TypeOfDataEnrichment
        {
            get { return _TypeOfDataEnrichment; }
            set { _TypeOfDataEnrichment = value; }
        }

        public string SearchText
        {
            get { return _SearchText; }
            set { _SearchText = value; }
        }

        public string ReplaceText
        {
            get { return _ReplaceText; }
            set { _ReplaceText = value; }
        }

        public string AppliesToField
        {
            get { return _AppliesToField; }
            set { _AppliesToField = value; }
        }
    }
}
