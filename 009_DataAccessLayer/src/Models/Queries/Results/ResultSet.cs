using System.Collections.Generic;

namespace DataAccessLayer.Models.Queries.Results
{
    /// <summary>
    /// This class serves as a data binding to hold result sets from SQLite databases.
    /// </summary>
    public class ResultSet
    {
        /// <summary>
        /// List of ResultRow objects that represent a single row of a result.
        /// </summary>
        public List<ResultRow> Rows { get; set; }

        public ResultSet()
        {
            this.Rows = new List<ResultRow>();
        }

        public void AddResultRow(ResultRow row)
        {
            this.Rows.Add(row);
        }

        public void AddResultRow(object[] cells)
        {
            this.Rows.Add(new ResultRow(cells));
        }

        public void AddResultSet(ResultSet resultSet)
        {
            this.Rows.AddRange(resultSet.Rows);
        }

        public int RowCount()
        {
            return this.Rows.Count;
        }

    }
}
