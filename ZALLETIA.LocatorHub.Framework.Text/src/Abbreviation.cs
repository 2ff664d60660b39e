/*
 * Holds one abbreviation as two mutable strings; Abbreviations matches a query token against From
 * and puts To in its place when building query variations.
 */
namespace ZALLETIA.LocatorHub.Framework.Text
{
    public class Abbreviation
    {
        string _To;
        string _From;

        public Abbreviation()
        {
        }

        public Abbreviation(string inTo, string inFrom)
        {
            _To = inTo;
            _From = inFrom;
        }

        public string To
        {
            get { return _To; }
            set { _To = value; }
        }

        public string From
        {
            get { return _From; }
            set { _From = value; }
        }
    }
}
