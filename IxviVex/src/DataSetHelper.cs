/*
 * Builds a one-column table of the distinct values in one column of a source table, and adds the
 * result to a held DataSet when one was given.
 */
namespace IxviVex
{
    using System;
    using System.Data;
    using System.Linq;

    class DataSetHelper
    {
        /// <summary>
        /// When null, as after the parameterless constructor, results are returned but not added to
        /// any DataSet.
        /// </summary>
        public DataSet ds;

        public DataSetHelper(ref DataSet _DataSet)
        {
            ds = _DataSet;
        }

        public DataSetHelper()
        {
            ds = null;
        }


        /// <summary>
        /// Two DBNull values count as equal, and one DBNull never equals a real value; otherwise
        /// Object.Equals decides.
        /// </summary>
        private bool ColumnEqual(object _A, object _B)
        {
            if (_A == DBNull.Value && _B == DBNull.Value)
                return true;
            if (_A == DBNull.Value || _B == DBNull.Value)
                return false;
            return (_A.Equals(_B));
        }


        public DataTable SelectDistinctValues(string _ResultTableName, DataTable _SourceTable, string _FilterColumnName)
        {
            DataTable dt = new DataTable(_ResultTableName);
            dt.Columns.Add(_FilterColumnName, _SourceTable.Columns[_FilterColumnName].DataType);
            object LastValue = null;

            // Sorting on the bracketed, escaped column name puts equal values next to each other.
            // Comparing each row only with the last kept value then drops duplicates, so A, B, A
            // sorts to A, A, B and yields A, B.
            foreach (DataRow Row in _SourceTable.Select("", "[" + _FilterColumnName.Replace("\\", "\\\\").Replace("]", "\\]") + "]"))
            {
                if (LastValue == null || !(ColumnEqual(LastValue, Row[_FilterColumnName])))
                {
                    LastValue = Row[_FilterColumnName];
                    dt.Rows.Add(new object[] { LastValue });
                }
            }

            // Adding a second result with the same table name to the same DataSet throws.
            if (ds != null)
                ds.Tables.Add(dt);

            return dt;
        }


    }
}
