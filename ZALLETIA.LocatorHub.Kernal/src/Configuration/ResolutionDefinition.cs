/*
 * Holds one target name with its condition and rank; only Rank can change after construction,
 * which matches the editor form, where users may edit just the Rank column and must keep it
 * between 0 and 100.
 */
using System;
using System.Windows.Forms;
using System.Drawing.Design;
namespace ZALLETIA.LocatorHub.Kernal.Configuration
{
    public class ResolutionDefinition
    {
        #region Variable Declaration
        private string _TargetName;
        private string _Condition;
        private int _Rank;
        #endregion
        #region Constructor
        public ResolutionDefinition(string targetName, string condition, int rank)
        {
            TargetName = targetName;
            Condition = condition;
            Rank = rank;
        }
        /// <summary>
        /// For a target without a condition, the text "N/A" is stored and later shown or saved like
        /// any other condition.
        /// </summary>
        public ResolutionDefinition(string targetName, int rank)
            : this(targetName, "N/A", rank)
        {
        }
        #endregion
        #region Property
        public String TargetName
        {
            get { return _TargetName; }
            private set { _TargetName = value; }
        }
        public String Condition
        {
            get { return _Condition; }
            private set { _Condition = value; }
        }
        public int Rank
        {
            get { return _Rank; }
            set { _Rank = value; }
        }
        #endregion
    }
}
