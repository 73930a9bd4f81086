/*
 * A row whose data is the extra value followed by the original values. For example, x plus [1, 2]
 * prints as [x, 1, 2].
 */
using System.Collections.Generic;
using System.Linq;

namespace DataBrokerClient.DataProvider
{
    public class ExtraColumnDecoratorRow : IResultRow
    {
        public ExtraColumnDecoratorRow(string extraData, IEnumerable<object> data)
        {
            Data = new[] { extraData }.Concat(data);
        }

        public IEnumerable<object> Data { get; }

        public override string ToString()
        {
            return $"[{string.Join(", ", Data)}]";
        }
    }
}
