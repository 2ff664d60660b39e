/*
 * Decides whether a house-number candidate is worth expanding by looking at which other parsers'
 * entries remain in its NextParseString and at related ancestor elements. A street-level entry is
 * enough on its own. A premise-level entry is enough unless discount words are configured, in
 * which case the related premise element must pass them. Otherwise a usable postcode ancestor is
 * required.
 */
using System;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class HouseNumberWorthExpandingCondition : ParseValidationCondition
    {
        /// <summary>
        /// Optional; null makes any premise-level entry sufficient without checking the premise
        /// element's text.
        /// </summary>
        private string[] _DiscountedPremisedWords;
        private string[] _Premises;
        private string[] _Streets;
        private string[] _Areas;
        private string _Postcode;

        public HouseNumberWorthExpandingCondition(string[] inPremiseLevelParsers, string[] inStreetLevelParsers, string[] inAreaLevelParsers, string inPostcodeParser)
        {
            _Premises = inPremiseLevelParsers;
            _Streets = inStreetLevelParsers;
            _Areas = inAreaLevelParsers;
            _Postcode = inPostcodeParser;
            _DiscountedPremisedWords = null;
        }

        public HouseNumberWorthExpandingCondition(string[] inPremiseLevelParsers, string[] inStreetLevelParsers, string[] inAreaLevelParsers, string inPostcodeParser, string[] inDiscountedPremisedWords)
        {
            _Premises = inPremiseLevelParsers;
            _Streets = inStreetLevelParsers;
            _Areas = inAreaLevelParsers;
            _Postcode = inPostcodeParser;
            _DiscountedPremisedWords = inDiscountedPremisedWords;
        }

        public override bool IsValidEntry(StackElement element)
        {
            bool inPremiseLevel = ZALLETIA.LocatorHub.Framework.Text.TextAlgorithm.ContainsAny(element.NextParseString, _Premises);
            bool inStreetLevel = ZALLETIA.LocatorHub.Framework.Text.TextAlgorithm.ContainsAny(element.NextParseString, _Streets);

            if (inStreetLevel)
            {
                return true;
            }

            if (_DiscountedPremisedWords == null)
            {
                if (inPremiseLevel)
                {
                    return true;
                }
            }

            // if they only exist within Intersect words - retest againist filter words =/ no filter value!

            if (inPremiseLevel)
            {
                bool validCount = false;

                foreach (string pw in _Premises)
                {
                    if (element.NextParseString.IndexOf(pw) >= 0)
                    {
                        // The entry's last character serves as the parser letter for
                        // GetParentRelatedElement, so each premise entry, like the postcode entry
                        // below, must end with that letter.
                        StackElement pwel = element.GetParentRelatedElement(pw[pw.Length - 1]);

                        // The match text is padded with a space on each side before the
                        // ContainsAny test, so a discount entry written with surrounding spaces
                        // can also match the first or last word.
                        if (!ZALLETIA.LocatorHub.Framework.Text.TextAlgorithm.ContainsAny(" " + pwel.CurrentMatchString + " ", _DiscountedPremisedWords))
                        {
                            if (!pwel.IsLowContentElement)
                            {
                                validCount = true;
                            }
                        }
                    }
                }
                if (validCount)
                {
                    return true;
                }
            }

            // Reached when no street entry and no qualifying premise element were found; from here
            // the postcode ancestor decides.
            StackElement postcodeElement = element.GetParentRelatedElement(_Postcode[_Postcode.Length - 1]);

            if (postcodeElement == null)
            {
                return false;
            }

            if (string.IsNullOrEmpty(postcodeElement.CurrentMatchString))
            {
                return false;
            }

            string postcodeString = postcodeElement.CurrentMatchString;

            // A postcode match that still contains a '*' or '?' wildcard, such as "AB1*", does not
            // count.
            if (postcodeString.IndexOfAny(new char[] { '*', '?' }) >= 0)
            {
                return false;
            }

            return true;
        }


    }
}
