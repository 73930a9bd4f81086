using System;
using System.Collections.Generic;
using System.Linq;

namespace DataBrokerClient.DataProvider
{
    /// <summary>
    /// Represents a single row of data.
    /// </summary>
    public class ResultRow : IResultRow
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ResultRow"/> class.
        /// </summary>
        public ResultRow(IEnumerable<object> data)
        {
            Data = data;
        }

        /// <summary>
        /// The values in this row.
        /// </summary>
        public IEnumerable<object> Data { get; private set; }

        public override String ToString()
        {
            return $"[{string.Join(", ", Data)}]";
        }
    }
}
