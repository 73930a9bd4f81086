/*
 * Supplies SQL strings, one for each of six log kinds.
 */
namespace Data.Queries
{
    public interface ITimelineSqlBuilder
    {
        string GetApplicationLogsSql();
        string GetDeleteLogsSql();
        string GetPrintLogsSql();
        string GetViolationLogsSql();
        string GetWebsiteLogsSql();
        string GetWindowLogsSql();
    }
}
