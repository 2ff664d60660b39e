/*
 * Turns reverse-geocode distances into confidence percentages and converts distances between
 * units. Both CalculateConfidences overloads weight each candidate by an inverse distance factor,
 * then scale the squared factors so the results add up to 100. One overload works on a list by
 * position and the other on a dictionary keyed by id. The ReadDistance overloads parse the
 * LH_REVERSEGEOCODE_DISTANCE column from a row as text. ConvertDistanceUnits goes through a table
 * of metre factors that is built on first use and cached in a static field.
 */
using System;
using System.Collections.Generic;
using System.Data;
using ZALLETIA.LocatorHub.Client;

namespace ZALLETIA.LocatorHub.Kernal
{
    public static class ReverseGeocoding
    {
        /// <summary>
        /// Cache behind ConversionFactors; it stays null until that property is first read.
        /// </summary>
        private static Dictionary<DistanceUnits, double> _ConversionFactors = null;
        /// <summary>
        /// Returns one percentage per input distance, in the same order. IDF = 1/(1+d/R)^2, and
        /// since AvgIDF*n equals SumIDF, each est_v works out to IDF^2/SumIDF. The final value is
        /// therefore 100*IDF^2 divided by the sum of all IDF^2. Example with R = 100 and distances
        /// 0 and 100: the IDFs are 1 and 0.25, the squares 1 and 0.0625, and the results 94.12 and
        /// 5.88.
        /// </summary>
        public static List<double> CalculateConfidences(List<double> distances, double maximumSearchRadius)
        {
            List<double> pcs = new List<double>();
            List<double> idfs = new List<double>();
            double  SumIDF = 0.0;
            for (int i = 0; i < distances.Count; i++)
            {
                double distance = distances[i];
                // A distance of 0 gives IDF 1 and a distance equal to the radius gives 0.25. A
                // zero radius makes d/R infinite, or NaN when d is also 0.
                double IDF = 1 / Math.Pow(((double)1 + (distance / maximumSearchRadius)), 2); 
                SumIDF = SumIDF + IDF;
                idfs.Add(IDF);
            }
            // An empty list makes this 0/0 = NaN, but the loops below then do nothing and an empty
            // list is returned.
            double AvgIDF = SumIDF / (double)distances.Count;
            List<double> est_v = new List<double>();
            double sumest_v = 0;
            for (int i = 0; i < distances.Count; i++)
            {
               double  est_v1 = (idfs[i] / (double)distances.Count) * (idfs[i] / AvgIDF); 
               sumest_v=sumest_v + est_v1;
               est_v.Add(est_v1);
            }

            for (int i = 0; i < distances.Count; i++)
            {
                // Normalises so the percentages sum to 100, up to rounding.
                pcs.Add(est_v[i]*(100.0/sumest_v));
            }
            return pcs;
        }

        /// <summary>
        /// Same calculation as the list overload, keyed by id instead of position, so a caller can
        /// look up each candidate's confidence directly. An empty dictionary returns an empty
        /// dictionary. With R = 100, ids at distances 0 and 100 get 94.12 and 5.88, as in the list
        /// version.
        /// </summary>
        public static Dictionary<string,double> CalculateConfidences(Dictionary<string,double> idDistance, double maximumSearchRadius)
        {
            Dictionary<string, double> idfs = new Dictionary<string, double>();
            Dictionary<string,double> est_vs= new Dictionary<string,double> ();
            Dictionary<string,double> ests=new Dictionary<string,double>();
            double SumIDF = 0.0;
            double distance = 0.0;
            double IDF = 0.0;
            double est_v = 0.0;
            double sumest_v = 0.0;
            double est_c = 0.0;
            string uprn = string.Empty; 
             foreach (KeyValuePair<string, double> kvp in idDistance)
            {
                uprn = kvp.Key;
                distance = kvp.Value;
                 IDF = 1 / Math.Pow(((double)1 + (distance / maximumSearchRadius)), 2); 
                 SumIDF += IDF;
                 if (!idfs.ContainsKey(uprn))
                 {
                     idfs.Add(uprn, IDF);
                 }
            }
            double AvgIDF = SumIDF / (double)idDistance.Count;
            sumest_v = 0;
            foreach (KeyValuePair<string, double> kvp in idfs)  
            {
              uprn = kvp.Key;
              IDF =  kvp.Value;
              est_v = (IDF / (double)idDistance.Count) * (IDF / AvgIDF);
              sumest_v = sumest_v + est_v;
              if (!est_vs.ContainsKey(uprn))
              {
                  est_vs.Add(uprn, est_v);
              }
            }

             foreach (KeyValuePair<string, double> kvp in est_vs)  
            {
              uprn = kvp.Key;
              est_v =  kvp.Value;
              est_c= est_v*(100.0/sumest_v);
              if (!ests.ContainsKey(uprn))
              {
                  ests.Add(uprn, est_c);
              }
            }
            return ests;
        }

        /// <summary>
        /// Reads the distance column through its string form, so the text must parse as a double
        /// under the current culture. A DBNull value becomes an empty string and fails. A failed
        /// parse throws InvalidCastException naming the column rather than returning a default.
        /// </summary>
        public static double ReadDistance(DataRow dataRow)
        {
            double returnvalue=0.0;
            if (!double.TryParse(dataRow["LH_REVERSEGEOCODE_DISTANCE"].ToString(),out returnvalue))
            {
                throw new InvalidCastException(string.Format("Unable to convert {0} to double", "LH_REVERSEGEOCODE_DISTANCE"));
            }
            return returnvalue;
        }

        /// <summary>
        /// Same parsing rule as the DataRow overload, applied to a LocatorResultRow.
        /// </summary>
        public static double ReadDistance(LocatorResultRow row)
        {
            double returnvalue = 0.0;
            if (!double.TryParse(row["LH_REVERSEGEOCODE_DISTANCE"].ToString(), out returnvalue))
            {
                throw new InvalidCastException(string.Format("Unable to convert {0} to double", "LH_REVERSEGEOCODE_DISTANCE"));
            }
            return returnvalue;
        }

        /// <summary>
        /// Converts a distance to another units
        /// </summary>
        /// <param name="distanceToConvert">The distance to convert</param>
        /// <param name="inputUnits">The input units of the distance</param>
        /// <param name="outputUnits">The units to convert the distance to</param>
        /// <returns>The converted distance or the original distance if the distances cannot be converted</returns>
        public static double ConvertDistanceUnits(double distanceToConvert, DistanceUnits inputUnits, DistanceUnits outputUnits)
        {
            double returnvalue = distanceToConvert;
            // Same units, or either side Unknown, returns the input untouched, so Unknown never
            // reaches the factor table.
            if (inputUnits != outputUnits && inputUnits != DistanceUnits.Unknown && outputUnits != DistanceUnits.Unknown)
            {
                // Converts through a shared base unit: multiply by the input factor, then divide
                // by the output factor. 1 mile to Feet is 1609.344 / 0.3048 = 5280.
                double inputmetres = distanceToConvert * (ConversionFactors[inputUnits]);
                returnvalue = inputmetres / (ConversionFactors[outputUnits]);
            }
            return returnvalue;
        }

        #region conversion dictionary logic from old connector
        /// <summary>
        /// Built on first read into a local dictionary and only then assigned to the static field,
        /// so the field never holds a partly filled table; later reads reuse it.
        /// </summary>
        private static Dictionary<DistanceUnits, double> ConversionFactors
        {
            get
            {
                if (_ConversionFactors == null)
                {
                    Dictionary<DistanceUnits, double> factors = new Dictionary<DistanceUnits, double>();
                    // Each factor is metres per one unit. The ASCII_ factors are not on that
                    // scale, so converting between them and the other units gives inconsistent
                    // results.
                    factors.Add(DistanceUnits.ASCII_Inch, (1 / 1000.0));
                    factors.Add(DistanceUnits.ASCII_mm, (1 / 100.0));
                    factors.Add(DistanceUnits.ASCII_userunits, (1 / 10.0));
                    factors.Add(DistanceUnits.Millimeters, (1 / 1000.0));
                    factors.Add(DistanceUnits.Centimeters, (1 / 100.0));
                    factors.Add(DistanceUnits.Decimeters, (1 / 10.0));
                    factors.Add(DistanceUnits.Kilometers, 1000.0);
                    factors.Add(DistanceUnits.Meters, 1.0);
                    factors.Add(DistanceUnits.Inches, 0.0254); //Convert Inches To Metres
                    factors.Add(DistanceUnits.Feet, 0.3048); //Convert Feet To Metres
                    factors.Add(DistanceUnits.Yards, 0.9144); //Convert Yards To Metres
                    factors.Add(DistanceUnits.Miles, 1609.344); //Convert Miles To Metres
                    factors.Add(DistanceUnits.NauticalMiles, 1852.0); //Convert NauticalMiles To Metres
                    factors.Add(DistanceUnits.Points, 0.0003528);
                    // Listed in the table, but ConvertDistanceUnits returns before any lookup when
                    // either unit is Unknown.
                    factors.Add(DistanceUnits.Unknown, 1.0);
                    _ConversionFactors = factors;
                }
                return _ConversionFactors;
            }
        }
        #endregion

    }
}
