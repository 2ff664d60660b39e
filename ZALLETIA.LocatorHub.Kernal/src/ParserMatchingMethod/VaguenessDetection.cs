/*
 * Carries two scores that callers read and overwrite freely; the setters assign without comparing,
 * so keeping the highest value is up to the caller.
 */
namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class VaguenessDetection
    {
        #region vaguenessdetection

        public double HighestScoringVagueBranch
        {
            get { return _Highest; }
            set { _Highest = value; }
        }

        public double HighestScoringPotentialMatch
        {
            get { return _HighestPotential; }
            set { _HighestPotential = value; }
        }


        /// <summary>
        /// Both backing fields start at -1, which callers read until a value is set.
        /// </summary>
        private double _Highest = -1;
        private double _HighestPotential = -1;
        #endregion //vaguenessdetection
    }
}
