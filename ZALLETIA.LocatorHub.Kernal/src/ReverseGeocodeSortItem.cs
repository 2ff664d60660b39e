/*
 * Lets locator result rows be sorted by reverse-geocode distance. Each item wraps one row and
 * reads its LH_REVERSEGEOCODE_DISTANCE column on every access. CompareTo orders items by ascending
 * distance, so List.Sort puts the nearest row first.
 */
using System;
using ZALLETIA.LocatorHub.Client;

namespace ZALLETIA.LocatorHub.Kernal
{
    public class ReverseGeocodeSortItem : IComparable<ReverseGeocodeSortItem>
    {
        private LocatorResultRow _Row;
        public ReverseGeocodeSortItem(LocatorResultRow row)
        {
            Row = row;
        }
        public LocatorResultRow Row
        {
            get
            {
                return _Row;
            }
            set
            {
                _Row = value;
            }
        }
        public double Distance
        {
            get
            {
                return Convert.ToDouble(Row["LH_REVERSEGEOCODE_DISTANCE"]);
            }
        }
        #region IComparable<ReverseGeocodeSortItem> Members

        public int CompareTo(ReverseGeocodeSortItem other)
        {
            // Both doubles are cast to decimal, which throws OverflowException for NaN, infinity
            // or magnitudes beyond decimal's range.
            return decimal.Compare((decimal)this.Distance, (decimal)other.Distance);
        }

        #endregion

    }
}
