/*
 * Holds the rows of a match result, all built over one shared LocatorColumnCollection handed in at
 * creation. New rows come only from InsertNewRow, which appends them, so every row shares the same
 * column layout.
 */
using System.Collections.Generic;

namespace ZALLETIA.LocatorHub.Client
{
    public class LocatorResultRowCollection : System.Collections.Generic.IEnumerable<LocatorResultRow>
    {
        System.Collections.Generic.List<LocatorResultRow> _Rows;
        LocatorColumnCollection _Columns;

        internal LocatorResultRowCollection(LocatorColumnCollection inCols)
        {
            _Rows = new List<LocatorResultRow>();
            _Columns = inCols;
        }

        public LocatorResultRow InsertNewRow()
        {
            LocatorResultRow row = new LocatorResultRow(_Columns);
            _Rows.Add(row);
            return row;
        }

        /// <summary>
        /// Copies values by column name into positions 0 to Count-1, so the source row may order
        /// its columns differently as long as it answers to each name.
        /// </summary>
        public LocatorResultRow InsertNewRow(LocatorResultRow rowToClone)
        {
            LocatorResultRow row = InsertNewRow();
            for (int i = 0; i < _Columns.Count; i++)
            {
                row[i] = rowToClone[_Columns[i].ColumnName];
            }
            return row;
        }
        public void RemoveAt(int index)
        {
            _Rows.RemoveAt(index);
        }

        public void Remove(LocatorResultRow item)
        {
            // The bool from List.Remove is dropped; an item that isn't present is simply ignored.
            _Rows.Remove(item);
        }

        public int Count
        {
            get
            {
                return _Rows.Count;
            }
        }

        public LocatorResultRow this[int index]
        {
            get
            {
                return _Rows[index];
            }
        }

        #region IEnumerable<LocatorResultRow> Members

        /// <summary>
        /// Walks by index, rereading Count each step, so rows added during enumeration are also
        /// visited and no "collection modified" error is raised.
        /// </summary>
        public IEnumerator<LocatorResultRow> GetEnumerator()
        {
            for (int i = 0; i < _Rows.Count; i++)
            {
                yield return _Rows[i];
            }
        }

        #endregion

        #region IEnumerable Members

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        #endregion
    }
}
