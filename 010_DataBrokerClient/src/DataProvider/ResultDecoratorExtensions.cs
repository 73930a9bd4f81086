/*
 * A fluent shortcut that wraps results so every row gains a leading column holding one shared
 * value.
 */
namespace DataBrokerClient.DataProvider
{
    public static class ResultDecoratorExtensions
    {
        public static IReportResults AddColumn(this IReportResults results, string columnName, string columnData)
        {
            return new ExtraColumnDecoratorResults(columnName, columnData, results);
        }
    }
}
