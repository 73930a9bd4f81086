using System;

namespace DataAccessLayer.Models.Queries.Results
{
    public class ResultRow
    {
        /// <summary>
        /// Array of objects representing the cells of a row.
        /// </summary>
        public object[] Cells { get; set; }

        public ResultRow()
        {
            Cells = new object[0];
        }

        public ResultRow(object[] cellVals)
        {
            this.Cells = cellVals;
        }

        public void AddCells(object[] values)
        {
            this.Cells = values;
        }

        public int ColumnCount()
        {
            return Cells.Length;
        }

        /// <summary>
        /// Performs typesafe result returning of a specific type.
        /// The type passed MUST match the type in the database.
        /// </summary>
        public T GetValue<T>(int index)
        {
            object num = this.Cells.GetValue(index);

            // First, try without mutations to the data. This should result in effectively zero gc operations
            // since its running the "is" keyword for the type check
            if (num is T)
            {
                return (T)num;
            }

            // Try to mutate directly
            try
            {
                return (T)Convert.ChangeType(num, typeof(T));
            }
            catch (InvalidCastException) { /* fail silently and return the default */ }

            return default(T);
        }

        public bool IsDBNull(int index)
        {
            object num = this.Cells.GetValue(index);
            return DBNull.Value.Equals(num);
        }
    }
}
